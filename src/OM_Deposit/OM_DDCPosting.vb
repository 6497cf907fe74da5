' Handles the server calls for the deposit DDC posting screen. Each public method parses the
' incoming screen XML into entity values (ColnEntVar) and a dataset, works on them, and returns a
' string array holding a status in slot 0 and the rebuilt XML in slot 1. FnSetToDB first runs
' FnAssgnEvToStr, which fills the shared event fields (above all strUnqID and strConn), and only
' then opens the connection keyed by strUnqID. For operation tag "E" it chains key validation, an
' existence check and the insert, and turns each outcome into a coded message packed back into the
' returned XML.
Imports THEMEPROCBS
Imports THEMEPROCBS.THEMEPROCBSGEN
Imports TTDataAccess.FRW.TTDataAccess
Imports THEMEPROCBSFRW.FRW.TTXMLMessage
Imports THEMEPROCBSFRW.FRW.CBS_Config
Imports THEMEPROCBSFRW.FRW.TTDeveloper
Imports THEMEPROCBS.BL_Deposits
Imports THEMEPROCBS.DAL_Deposits


Namespace OM_Deposit
Public Class OM_DDCPosting
    Dim objDALFTP As New clsFTPConn
    Dim ObjTHEMEPROCBS As New DAL_THEMEPROCBS.clsTHEMEPROCBS
    Dim objTDll As New StrManip
    Dim objTHEMEPROCBSGEN As New clsTHEMEPROCBSGEN
    Dim objXMLMsg As New clsXMLMessage
    Dim objSys As New StrManip
    Dim passval As String
    ''' <summary>
    ''' Entity values parsed from the request XML; shared across methods, so each public method
    ''' parses the request again before reading them.
    ''' </summary>
    Dim ColnEntVar() As Microsoft.VisualBasic.Collection
    Dim ds As DataSet
    Dim dsreturn As DataSet
    Dim mode As String
    Dim Dsparam As New DataSet
    Dim Returnval As String
    Dim strFetch As String
    Dim strerrmsg As String
    Private _ScrXmlSchema As String
    Dim StrRet(2) As String
    Dim StrLclRet(2) As String
    Dim colparam As Collection
    Private _ScrXmlCaption As String

    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property

    ''' <summary>
    ''' Passed to the XML parser on every parse, and copied into the business object before key
    ''' validation.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property


    'Defining,Declaring and Instantiating the Variables,Objects and the Arrays.
    Dim objBConfg As New CBS_Config
    Dim objDATxn As New DAComCon
    ''' <summary>
    ''' Filled by FnAssgnEvToStr from the event row; strUnqID names the connection and is passed to
    ''' every business and data call.
    ''' </summary>
    Dim StrScrId As String, strUsrID As String, strLang As String, strOPRTN As String, strMnuID As String
    Dim strbusnsdt As String, strDtTime As String, strUnqID As String, StrOprBrId As String, strConn As String
    Dim dsRtn As DataSet = New DataSet
    Dim dsobj As DataSet = New DataSet
    Dim StrCommitFld As String, strTblName As String, StrDispFld As String, StrBrid As String, StrDDCNo As String, strScrMVal As String
    Dim strPkid As String, ObjDal As New DAL_DDCPosting
    Dim tranmode1 As Boolean, tranmode2 As Boolean

    Dim strtxnflag As String


    ''' <summary>
    ''' Defaults a new screen: stamps the request branch on the control row and the first upload
    ''' row, adds the business date, and returns status "-1" with the rebuilt XML. It needs a first
    ''' row in each table, otherwise it throws and the exception is rethrown.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            dsRtn.Tables("TBLCONTROL").Rows(0)("OprBrID") = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("BrID") = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("BusnsDt") = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            StrRet(0) = "-1" : StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRet
        Catch
            Throw
        End Try
    End Function

    Public Function FnSetToDB(ByVal strXml As String, ByVal allowoverride As String) As String()
        Dim objBL As BL_DDCPosting = New BL_DDCPosting
        Dim arr() As String = New String(2) {}
        Try
            StrCommitFld = "-1"
            ' Must run before the connection is created, because it sets strUnqID, strConn,
            ' strLang and strOPRTN, which are read below.
            FnAssgnEvToStr(strXml, ColnEntVar, dsobj)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            StrBrid = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            mode = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strPkid = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            ' Raises the command timeout for this connection to 1800 before any posting call runs.
            objDATxn.CmdTimeout = "1800"
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            ' Only tag "E" is handled; any other tag leaves the Select without a Return, so the
            ' function yields Nothing after the finally block runs.
            Select Case strOPRTN
                Case "E"
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    ' Key validation gets the XML rebuilt from the parsed data; status "0" goes
                    ' back to the caller unchanged.
                    arr = objBL.FnKeyvaldtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg))
                    If arr(0) = "0" Then
                        Return arr
                    Else
                        ' Existence check: "0" is passed back with its status changed to "1", and
                        ' "-1" goes on to the insert. Any other code skips the insert and reaches
                        ' the XML rebuild below with its status as returned.
                        StrLclRet = objBL.FnChkExists(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg))
                        If StrLclRet(0) = "0" Then
                            StrLclRet(1) = StrLclRet(1)
                            StrLclRet(0) = "1"
                            Return StrLclRet
                        ElseIf StrLclRet(0) = "-1" Then
                            ' The insert receives the original request XML, not the rebuilt one.
                            StrLclRet = ObjDal.FuncDep_DDCIns(strUnqID, strXml)
                            ' The insert returned nothing, so E014 is added and a fresh three-slot
                            ' array is made to carry the message in slot 1.
                            If StrLclRet Is Nothing Then
                                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E014", "ERROR", objTDll.FNReadResource("E014", strLang, "MSG"))
                                StrLclRet = New String(2) {} : StrLclRet(1) = strerrmsg
                            Else
                                If StrLclRet(0) <> "-1" Then StrCommitFld = "0"
                                ' Insert status "-1" adds P040 (process); "0" adds V199 and "2"
                                ' adds V226 (validation). All three are reported as "-1", so the
                                ' caller tells them apart only by message. Any other status keeps
                                ' its value and adds E001.
                                If StrLclRet(0) = "-1" Then
                                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P040", "PROCESS", objTDll.FNReadResource("P040", strLang, "MSG"))
                                    StrLclRet(1) = strerrmsg : StrLclRet(0) = "-1"
                                ElseIf StrLclRet(0) = "0" Then
                                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V199", "VALIDATION", objTDll.FNReadResource("V199", strLang, "MSG"))
                                    StrLclRet(1) = strerrmsg : StrLclRet(0) = "-1"
                                ElseIf StrLclRet(0) = "2" Then
                                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V226", "VALIDATION", objTDll.FNReadResource("V226", strLang, "MSG"))
                                    StrLclRet(1) = strerrmsg : StrLclRet(0) = "-1"
                                Else
                                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strLang, "MSG"))
                                    StrLclRet(1) = strerrmsg
                                End If
                            End If
                            If StrCommitFld = "-1" Then strtxnflag = "N" Else strtxnflag = "N"
                        End If
                        ' Slot 1 is overwritten with the rebuilt XML, which carries every message
                        ' appended above.
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                        Return StrLclRet
                    End If
            End Select
        Catch ex As Exception
            Throw
        Finally
            ' The connection opened above is closed on every path, including the early validation
            ' returns and exceptions.
            If strtxnflag = "Y" Then
            End If : objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Resets colparam, parses the request and reads the tag and branch into locals. It then
    ''' returns the class-level StrLclRet as left by any earlier call on this instance.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            colparam = New Collection
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            Dim Strmode As String = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            Dim StrBrid As String = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            Return StrLclRet
        Catch
            Throw
        Finally
        End Try
    End Function

    Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()

    End Function

    ''' <summary>
    ''' Sets evTASKNAME from the IsParent flag in the first row of the first table: True gives
    ''' "TopLevel D" and False gives "TopLevelEn". It returns status "-1" with the rebuilt XML,
    ''' typed as Object because no return type is declared.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
        objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
        If ds.Tables(0).Rows(0)("IsParent") = True Then
            objTHEMEPROCBSGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TopLevel D")
        Else
            objTHEMEPROCBSGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TopLevelEn")
        End If
        StrRet(0) = "-1"
        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
        Return StrRet
    End Function

    ''' <summary>
    ''' Copies the first event row into the shared fields. For example, user "u1", screen "s2" and
    ''' time "10 30" give strUnqID "u1s21030".
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Microsoft.VisualBasic.Collection, ByRef DS As DataSet)
        Try
            Dim dsevent As New DataSet
            objXMLMsg.FuncGetXMLString(strXML, dsevent, DS, strerrmsg)
            StrScrId = dsevent.Tables(0).Rows(0)("evScrId") : strUsrID = dsevent.Tables(0).Rows(0)("evUsrId") : strLang = dsevent.Tables(0).Rows(0)("evUsrBrwLang")
            strOPRTN = dsevent.Tables(0).Rows(0)("evOprtnTag") : strMnuID = dsevent.Tables(0).Rows(0)("evMnuId") : strbusnsdt = dsevent.Tables(0).Rows(0)("evBusnsDt")
            strDtTime = dsevent.Tables(0).Rows(0)("evDateTime") : strUnqID = strUsrID + StrScrId + strDtTime : strUnqID = Replace(strUnqID, " ", "")
            StrOprBrId = dsevent.Tables(0).Rows(0)("evBrId") : strConn = objBConfg.GetCnStr
        Catch ex As Exception
            Throw
        End Try
    End Function

End Class
End Namespace
