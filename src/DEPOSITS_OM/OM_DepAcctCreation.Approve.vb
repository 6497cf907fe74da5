' Runs FnTxnApproval inside one database transaction keyed by strUnqID, committing or rolling back
' by its first returned element. The outcome flag and an XML message built from the shared
' ColnEntVar, dsOM and StrErrMsg state are returned together.
Imports System.Data.SqlClient
Imports TTDataAccess.FRW.TTDataAccess.DAComCon
Imports THEMEPROCBSFRW.FRW.TTXMLMessage
Imports TTDataAccess.FRW.TTErrorHandler
Imports TTDataAccess.FRW.TTException
Imports THEMEPROCBS.BL_GENERICCONSTANT
Imports BL_DEPOSITS.BL_DEPOSITS_GENERICCONSTANT
Imports BL_DEPOSITS.BL_DEPOSITS_TXNVATIABLES
Imports BL_DEPOSITS.BL_DEPOSITS_TXNVALIDATE
Imports BL_DEPOSITS.BL_DEPOSITS_TXNCALCULATION
Imports BL_DEPOSITS.BL_DEPOSITS_TXNAUDIT
Imports BL_DEPOSITS.BL_DEPOSITS_TXNPOST
Imports BL_DEPOSITS.BL_DEPOSITS_TXNVAT
Imports BL_DEPOSITS.BL_DEPOSITS_TXNCHECKER
Imports OM_Reports.OM_RPT_GENERICCONSTANTS
Imports DAL_DEPOSITS.DALDEPOSITSConstants


Namespace DEPOSITS_OM

    Partial Public Class OM_DepAcctCreation

#Region "Global Variables"


#End Region


        Public Function FnApprove(ByVal strUnqID As String, ByVal Xmlstr As String, ByVal AllowOverride As Boolean, ByVal strscreenID As String) As String()

            Try
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.SingleTransaction)
                ' Marks an open transaction so the Catch rolls back only when one exists; the flag
                ' is also passed to FnTxnApproval.
                Me.strTxnFlg = "Y"

                Dim strErrInfo(2) As String
                Dim retStrArr(2) As String
                ' FnTxnApproval receives both arrays, the flag and "N"; its returned array
                ' replaces retStrArr.
                retStrArr = FnTxnApproval(strUnqID, Xmlstr, AllowOverride, strscreenID, retStrArr, strErrInfo, Me.strTxnFlg, "N")
                ' Only the exact string "-1" commits; any other value, including Nothing, rolls
                ' back and reports "0".
                If retStrArr(0) = "-1" Then
                    strErrInfo(0) = "-1"
                    objTxn.FuncCommitTransaction(strUnqID)
                Else
                    strErrInfo(0) = "0"
                    objTxn.FuncRollbackTransaction(strUnqID)
                End If
                ' Built after the commit or rollback, so it reflects state left by FnTxnApproval.
                strErrInfo(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Return strErrInfo
            Catch ex As Exception
                If Me.strTxnFlg = "Y" Then
                    objTxn.FuncRollbackTransaction(strUnqID)
                    objTxn.FuncCloseConnection(strUnqID)
                End If
                ' A bare Throw keeps the original stack trace.
                Throw
            Finally
                ' Runs on success and after the Catch alike.
                objTxn.FuncCloseConnection(strUnqID)
            End Try

        End Function

    End Class

End Namespace
