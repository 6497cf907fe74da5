Imports TTDataAccess.FRW.TTDataAccess

Namespace THEMEPROCBS
    ''' <summary>Charges reckoned from a product charge set's slabs (SAM_tPrdChrgHdr, SAM_tPrdChrgDETL).</summary>
    Public Class clsDmdChrgCalc
        Private ReadOnly objTxn As New DAComCon

        ''' <summary>
        ''' Tables(0), one row: ChrgAmt, the amount of the charge set's first slab whose amount slab holds dblAmt and whose
        ''' duration slab holds the account's age (in months for DurSlabType M, days for D, else years); slabs are "from-to",
        ''' empty for any; 0 when none holds. OptnTypeID: the option type of the head that collects the charge.
        ''' </summary>
        Public Function FnChrgRoutine(ByVal strKey As String, ByVal strPrdID As String, ByVal strPrdChrgID As String, ByVal dblAmt As Double, ByVal intYrs As Integer, ByVal intMnths As Integer, ByVal intDays As Integer, ByVal intCalcDays As Integer) As DataSet
            Dim strType As String = UCase(Convert.ToString(objTxn.FnExecScalar(strKey, "SELECT DurSlabType FROM SAM_tPrdChrgHdr WHERE PrdChrgID=@p0", strPrdChrgID)))
            Dim dblDur As Double = If(strType = "M", intYrs * 12 + intMnths, If(strType = "D", intCalcDays, intYrs))
            Dim Holds As Func(Of Object, Double, Boolean) = Function(slab, v)
                                                              Dim parts() As String = Convert.ToString(slab).Split("-"c)
                                                              Return Trim(parts(0)) = "" OrElse (Val(parts(0)) <= v AndAlso (parts.Length < 2 OrElse Trim(parts(1)) = "" OrElse v <= Val(parts(1))))
                                                          End Function
            Dim dblChrg As Double = 0
            For Each r As DataRow In objTxn.FnExecQuery(strKey, "SELECT AmtSlab, DurSlab, ChrgAmt FROM SAM_tPrdChrgDETL WHERE PrdChrgID=@p0 ORDER BY PKID", strPrdChrgID).Tables(0).Rows
                If Holds(r("AmtSlab"), dblAmt) AndAlso Holds(r("DurSlab"), dblDur) Then
                    dblChrg = Val(Convert.ToString(r("ChrgAmt")))
                    Exit For
                End If
            Next
            Return objTxn.FnExecQuery(strKey, "SELECT @p1 AS ChrgAmt, COALESCE((SELECT o.OptnTypeID FROM SAM_tOprtnOptn o JOIN SAM_tPrdChrgHdr h ON h.ChrgID=o.ChrgID WHERE h.PrdChrgID=@p0 LIMIT 1),'') AS OptnTypeID", strPrdChrgID, dblChrg)
        End Function
    End Class
End Namespace
