' Drives an interest, accrual and charge processing screen. Each public method takes an XML
' request, parses it into the shared entity-variable collection and DataSet fields, and reads
' user, menu and log-date values from it. Those three values are joined into a key under which
' DAComCon opens a connection and, where used, a transaction, and each later call for that request
' passes the same key. FnSetToDB hands the request to FnExecute, which picks a routine from the
' calculation type, commits or rolls back on its status, and returns reply XML. Parsed values live
' in instance fields, so each call overwrites what the previous one left.
Imports System.Data
Imports TTDataAccess.FRW.TTDataAccess
Imports THEMEPROCBSFRW.FRW
Imports THEMEPROCBS
Imports THEMEPROCBS.DAL_THEMEPROCBS
Imports THEMEPROCBS.DAL_DEPOSITS
Imports THEMEPROCBS.BL_DEPOSITS
Imports OM_Reports
Imports THEMEPROCBS.DAL_LOANS
Public Class OM_IntRoutine


#Region " Scr XML & Scr Status"
    Private _ScrXmlCaption As String
    ''' <summary>
    ''' Passed to every FuncGetXMLString call in this class except the one in FnExecute, which
    ''' parses without a schema.
    ''' </summary>
    Private _ScrXmlSchema As String
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property
#End Region

#Region "Variable Declarations"
    ''' <summary>
    ''' Passed to each parse and extended by FuncAppendMessage in FnExecute before it is written
    ''' into the reply XML.
    ''' </summary>
    Dim StrErrMsg As String
    ''' <summary>
    ''' Connection key made by joining user ID, menu ID and log date with no separator, so parts
    ''' "A", "B" and "C" give "ABC". The create, begin, commit, rollback and close calls for one
    ''' request must all use the same value.
    ''' </summary>
    Dim strUnqID As String
    Dim strScrID As String
    Dim strUsrID As String
    Dim strOPRTN As String
    Dim strMnuID As String
    Dim strLogDt As String
    Dim strLang As String
    Dim StrBusnsDt As String
    Dim strConn As String
    ''' <summary>
    ''' Holds the TxnID column of the request; the value "Y" makes FnExecute call
    ''' FnFAS_sReInitializeTXNID before and after the chosen routine.
    ''' </summary>
    Dim strCHKBx As String

    ''' <summary>
    ''' dsOM and ColnEntVar are refilled by each parse, so concurrent calls on one instance would
    ''' overwrite each other's values.
    ''' </summary>
    Dim dsOM As DataSet
    Dim ColnEntVar() As Collection

    ''' <summary>
    ''' Keeps connections and transactions by key; see strUnqID.
    ''' </summary>
    Dim objTxn As New DAComCon
    Dim objXMLMsg As New THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim ObjTHEMEPROCBS As New THEMEPROCBS.DAL_THEMEPROCBS.clsTHEMEPROCBS
    Dim objBConfg As New THEMEPROCBSFRW.FRW.CBS_Config.CBS_Config
    Dim objBSyGen As New THEMEPROCBS.THEMEPROCBSGEN.clsTHEMEPROCBSGEN
    Dim ObjDAL As New THEMEPROCBS.DAL_IntRoutines
    Dim objTTDepr As New THEMEPROCBSFRW.FRW.TTDeveloper.StrManip
    Dim ObjIntRoutine As New THEMEPROCBS.clsIRC_IntRoutine
    Dim ObjInstLdgr As New THEMEPROCBS.clsInstLdgrPosting
    Dim objyrend As New THEMEPROCBS.clsYrEndRoutine
    Dim objpay As New THEMEPROCBS.clsDALPayOuts
    Dim OBJsI As New THEMEPROCBS.ClsDALSISettings

#End Region

#Region "Get - Modify"

    ''' <summary>
    ''' Parses the request, opens a connection under the built key and closes it again; the array it
    ''' returns is StrARR as declared, because no branch of the selection below assigns it.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, ByVal allowoverride As Boolean) As String()

        Try

            ' Upper bound 2 gives three elements, indices 0 to 2.
            Dim StrARR(2) As String

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, _ScrXmlSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strUnqID = strUsrID & strMnuID & strLogDt

            'Set the DB_Constr for the DB Connection creation
            strConn = objBConfg.GetCnStr

            'Create the DBConnection
            objTxn.FuncCreateConnection(strUnqID, strConn)

            'Based on the Operation Tag the DB functions are called
            Select Case strOPRTN
                Case "N"
                Case "V", "U"
                Case "M", "H", "G"
            End Select
            objTxn.FuncCloseConnection(strUnqID)
            Return StrARR

        Catch

            Throw

        End Try

    End Function

    ''' <summary>
    ''' Reads the header values into the shared fields, then delegates to FnExecute, which parses
    ''' the same XML again into its own DataSet and resets most of these fields, so the result is
    ''' exactly FnExecute's.
    ''' </summary>
    Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try

            Dim StrARR(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, _ScrXmlSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")

            ' FnExecute opens and closes its own connection, so none is created here.
            StrARR = FnExecute(XMLStr)

            Return StrARR

        Catch

            Throw

        End Try
    End Function

    Public Function FnDeleteFrmDB(ByVal XMLStr As String, ByVal allowoverride As Boolean) As String()
        Try
            Dim StrARR(2) As String
            Dim strArrRes(2) As String

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, _ScrXmlSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")

            'Set the DB_Constr for the DB Connection creation
            strConn = objBConfg.GetCnStr

            'Set Object Unique ID
            strUnqID = strUsrID & strMnuID & strLogDt

            'Create the DBConnection
            objTxn.FuncCreateConnection(strUnqID, strConn)

            ' Read-committed transaction opened under the same key as the connection.
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.tlReadCommitted)

            ' Element 0 equal to "-1" means success throughout this class; here it leads to commit
            ' and "-1", anything else to rollback and "0".
            If StrARR(0) = "-1" Then
                If StrARR(0) = "-1" Then
                    objTxn.FuncCommitTransaction(strUnqID)
                    strArrRes(0) = "-1"
                Else
                    objTxn.FuncRollbackTransaction(strUnqID)
                    strArrRes(0) = "0"
                End If
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                strArrRes(0) = "0"
            End If

            strArrRes(1) = StrARR(1)
            Return strArrRes

        Catch
            ' Rolls back and closes under the same key, then the bare Throw rethrows the original
            ' exception with its stack trace.
            objTxn.FuncRollbackTransaction(strUnqID)
            objTxn.FuncCloseConnection(strUnqID)
            Throw

        End Try
    End Function

    ''' <summary>
    ''' Only parses the request into the shared fields; Ctrl and EventName are not read.
    ''' </summary>
    Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, ByVal allowoverride As Boolean) As String()
        Try
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, _ScrXmlSchema)

        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Defaults both the calculation-to date and the value date to the business date from the
    ''' request header, then rebuilds the XML from the changed DataSet.
    ''' </summary>
    Function FnInitPage(ByVal XMLStr As String, ByVal allowoverride As Boolean) As String()

        Dim strArrRes(2) As String
        Dim strBusnsDt As String

        Try

            ' Starts dsOM empty before parsing instead of reusing the previous call's DataSet.
            dsOM = New DataSet

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, _ScrXmlSchema)
            strBusnsDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")

            ' Requires a TBLCONTROL table with at least one row; otherwise Rows(0) throws and the
            ' exception propagates unchanged.
            dsOM.Tables("TBLCONTROL").Rows(0).Item("CalcToDt") = strBusnsDt
            dsOM.Tables("TBLCONTROL").Rows(0).Item("ValueDt") = strBusnsDt

            ' Reports success whenever no exception occurs.
            strArrRes(0) = "-1"
            strArrRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            Return strArrRes

        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Runs the selected routine and commits or rolls back on its status. Element 0 is "-1" on
    ''' success, and element 1 becomes the reply XML. The connection is closed after the commit or
    ''' rollback; if an exception is caught, the transaction is rolled back, the connection is closed,
    ''' and the exception is rethrown.
    ''' </summary>
    Function FnExecute(ByVal StrXML As String) As String()
        Dim strArrRes() As String
        Dim ds As New DataSet
        Dim dsFndtls As New DataSet
        Dim dsTxnId As New DataSet

        Dim strCalcType As String
        Dim strPrdID As String
        Dim strAcctID As String
        Dim strToBrID As String
        Dim strTxnDt As String
        Dim strValueDt As String
        Dim strArrTxnID(2) As String


        Try

            ' Three empty slots; if no dispatch branch below matches, they stay empty, the status
            ' test fails and the run is rolled back.
            ReDim strArrRes(2)

            ' Parsed into the local ds without the screen schema, leaving dsOM untouched.
            objXMLMsg.FuncGetXMLString(StrXML, ColnEntVar, ds, StrErrMsg)

            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            StrBusnsDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")

            ' Every parameter comes from the first row of the first table; each column must exist
            ' and convert to String, so a missing row or column, or a DBNull, throws before any
            ' connection is opened.
            strCalcType = ds.Tables(0).Rows(0).Item("CalcType")
            strToBrID = ds.Tables(0).Rows(0).Item("BrID")
            strPrdID = ds.Tables(0).Rows(0).Item("PrdID")
            strAcctID = ds.Tables(0).Rows(0).Item("AcctID")
            strTxnDt = ds.Tables(0).Rows(0).Item("CalcToDt")
            strValueDt = ds.Tables(0).Rows(0).Item("ValueDt")
            strCHKBx = ds.Tables(0).Rows(0).Item("TxnID")


            strConn = objBConfg.GetCnStr

            strUnqID = strUsrID & strMnuID & strLogDt

            'Create the DBConnection
            objTxn.FuncCreateConnection(strUnqID, strConn)

            'Begin the Transaction for the DB calls
            If strCalcType <> "AProposal" And strCalcType <> "Areversal" And strCalcType <> "ODProposal" Then
                ' Only the three accrual proposal and reversal types, matched by the exact
                ' spellings tested above, run without a transaction opened here; every other type
                ' is wrapped in one read-committed transaction.
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.tlReadCommitted)
            End If

            ' With the TxnID flag "Y", transaction IDs for the branch and date are re-initialized
            ' with run flag "N" before the routine and again with "Y" after it, both under the
            ' same key.
            If strCHKBx = "Y" Then
                Dim StrTXNRun As String = "N"
                strArrTxnID = ObjDAL.FnFAS_sReInitializeTXNID(strUnqID, strToBrID, strTxnDt, StrTXNRun)
            End If

            ' Types are compared upper-cased, so "Capitalise" and "CAPITALISE" take the same
            ' branch; named types are tested first, and only an unnamed type falls through to the
            ' ID-based choice at the end.
            If UCase(strCalcType) = "CAPITALISE" Or UCase(strCalcType) = "REVERSAL" Then
                strArrRes = ObjIntRoutine.FnCapitaliseRoutine(strUnqID, strCalcType, strPrdID, strTxnDt, strValueDt, strTxnDt, strUsrID, strToBrID, strAcctID)
            ElseIf UCase(strCalcType) = "PAYOUT" Then
                ' Payout and SI both receive a fixed currency code and the user's language.
                strArrRes = objpay.FnReturnBOXML(strUnqID, strTxnDt, strToBrID, "INR", strUsrID, strLang)
            ElseIf UCase(strCalcType) = "SI" Then
                strArrRes = OBJsI.FnReturnBOXML(strUnqID, strTxnDt, strToBrID, "INR", strUsrID, strLang)
                ' SI status is forced to success, so its result is committed whatever
                ' FnReturnBOXML put in element 0.
                strArrRes(0) = "-1"
            ElseIf UCase(strCalcType) = "CHRGCAPZ" Then
                ' The two charge types differ only in the second collection name and the fourth,
                ' which is empty for the VRD variant; both pass the same credit GL ID.
                Dim strColl1Nme As String = "CHRG_SGetDDCAccts"
                Dim strColl2Nme As String = "CHRG_sGetDDCColnAmt"
                Dim StrColl4Nme As String = "CHRG_sGetDDCDays"
                Dim strCreditGLId As String = "27"
                Dim strbrnid As String
                Dim strmnuid As String
                strArrRes = ObjIntRoutine.FnChrgRoutine(strUnqID, strToBrID, strPrdID, strTxnDt, strUsrID, strCalcType, strCreditGLId, strColl1Nme, strColl2Nme, strmnuid, strbrnid, StrColl4Nme)
            ElseIf UCase(strCalcType) = "CHRGVRDCAPZ" Then
                Dim strColl1Nme As String = "CHRG_SGetDDCAccts"
                Dim strColl2Nme As String = "CHRG_sGetDDCVRDAmt"
                Dim StrColl4Nme As String = ""
                Dim strCreditGLId As String = "27"
                Dim strbrnid As String
                Dim strmnuid As String
                strArrRes = ObjIntRoutine.FnChrgRoutine(strUnqID, strToBrID, strPrdID, strTxnDt, strUsrID, strCalcType, strCreditGLId, strColl1Nme, strColl2Nme, strmnuid, strbrnid, StrColl4Nme)
            ElseIf UCase(strCalcType) = "REPORTS" Then
                ' Reports uses the branch-and-product overload, without an account.
                strArrRes = ObjIntRoutine.FnIntRoutine(strUnqID, strCalcType, strToBrID, strPrdID, strTxnDt, strValueDt, strTxnDt, strUsrID)
            ElseIf UCase(strCalcType) = "AREVERSAL" Then
                strArrRes = objyrend.FnAccruEODTask(strUnqID, strToBrID, strTxnDt, strUsrID, "AccruReversal")
            ElseIf UCase(strCalcType) = "APROPOSAL" Then
                strArrRes = objyrend.FnAccruEODTask(strUnqID, strToBrID, strTxnDt, strUsrID, "AccruProposal")
            ElseIf UCase(strCalcType) = "ODPROPOSAL" Then
                strArrRes = objyrend.FnAccruEODTask(strUnqID, strToBrID, strTxnDt, strUsrID, "ODProposal")
            ElseIf strToBrID <> "" And strPrdID <> "" And strAcctID <> "" Then
                strArrRes = ObjIntRoutine.FnIntRoutine(strUnqID, strCalcType, strToBrID, strPrdID, strAcctID, strTxnDt, strValueDt, strTxnDt, strUsrID)
            ElseIf strToBrID <> "" And strPrdID <> "" Then
                strArrRes = ObjIntRoutine.FnIntRoutine(strUnqID, strCalcType, strToBrID, strPrdID, strTxnDt, strValueDt, strTxnDt, strUsrID)

            ElseIf strPrdID <> "" Then
                strArrRes = ObjIntRoutine.FnIntRoutine(strUnqID, strCalcType, strPrdID, strTxnDt, strValueDt, strTxnDt, strUsrID)
            End If

            If strCHKBx = "Y" Then
                Dim StrTXNRun As String = "Y"
                strArrTxnID = ObjDAL.FnFAS_sReInitializeTXNID(strUnqID, strToBrID, strTxnDt, StrTXNRun)
            End If

            ' Element 1 of a failed result is treated as a message code: it becomes both the
            ' appended code and the resource key for the localized text.
            If strArrRes(0) = "-1" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P020", "Process", objTTDepr.FNReadResource("P020", strLang, "MSG"), "")
                objTxn.FuncCommitTransaction(strUnqID)
            Else
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strArrRes(1), "Error", objTTDepr.FNReadResource(strArrRes(1), strLang, "MSG"), "")
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            objTxn.FuncCloseConnection(strUnqID)
            ' Overwrites element 1, so a failure's message code reaches the caller only as the
            ' message appended to StrErrMsg.
            strArrRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)

            Return strArrRes

        Catch

            objTxn.FuncRollbackTransaction(strUnqID)
            objTxn.FuncCloseConnection(strUnqID)
            Throw

        End Try
    End Function

#End Region


    ''' <summary>
    ''' Returns the lookup list named by purpose as XML; the menu and branch IDs from the request
    ''' are passed as parameters p_MnuID and p_BrID, and the resulting DataSet replaces dsOM before
    ''' conversion.
    ''' </summary>
    Public Function FnRtnListItem(ByVal purpose As String, ByVal XMLStr As String) As String
        Try
            Dim ColEntVariables As New Collection
            Dim ColEntVarNames As New Collection
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, ScrXmlSchema)
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strUnqID = strUsrID & strMnuID & strLogDt
            ' Values and names are added in the same order, so each value sits at the position of
            ' its name in the parallel collection.
            ColEntVariables.Add(objBSyGen.FnRtnEntColValue(ColnEntVar, "EVMNUID"))
            ColEntVariables.Add(objBSyGen.FnRtnEntColValue(ColnEntVar, "EVBRID"))
            ColEntVarNames.Add("p_MnuID")
            ColEntVarNames.Add("p_BrID")
            ' The shared component is initialized again before each lookup.
            ObjTHEMEPROCBS.FuncInitComp()
            dsOM = ObjTHEMEPROCBS.FnRtnListItem(strUnqID, purpose, ColEntVariables, ColEntVarNames)
            Return objTTDepr.FnDSToXML(dsOM)

        Catch
            Throw

        End Try
    End Function

End Class
