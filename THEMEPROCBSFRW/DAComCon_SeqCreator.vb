Imports TTDataAccess.FRW.TTDataAccess
Imports THEMEPROCBSFRW.FRW.TTDeveloper

Namespace THEMEPROCBSFRW.FRW.TTSeqCreator
    ''' <summary>
    ''' Numbering by purpose and branch over ADM_tSeqNos. GetNextValue proposes the next number
    ''' without taking it; SetNextValue takes it, or the next free one when the proposal has been
    ''' taken meanwhile, and says so in Changed.
    ''' </summary>
    Partial Public Class DAComCon_SeqCreator
        Private ReadOnly objTxn As New DAComCon
        Private ReadOnly objManip As New StrManip

        ''' <summary>One row: Value and ClientVal, the next number of the purpose.</summary>
        Public Function GetNextValue(ByVal strKey As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As String
            Dim lngNext As Long = FnLastValue(strKey, strPurpose, strBrID) + 1
            Return FnRow(New String() {"Value", "ClientVal"}, New String() {lngNext, lngNext})
        End Function

        ''' <summary>
        ''' Takes strCurVal when it is still the next number (Changed "0"), else takes the next
        ''' number (Changed "1"). One row: Value (the number taken) and Changed.
        ''' </summary>
        Public Function SetNextValue(ByVal strKey As String, ByVal strCurVal As String, ByVal strPurpose As String, ByVal strFormat As String, Optional ByVal strBrID As String = "") As String
            Dim lngNext As Long = FnLastValue(strKey, strPurpose, strBrID) + 1
            objTxn.FnExecNonQuery(strKey, "INSERT OR REPLACE INTO ADM_tSeqNos (Purpose, BrID, LastVal) VALUES (@p0, @p1, @p2)", strPurpose, If(strBrID, ""), lngNext)
            Return FnRow(New String() {"Value", "Changed"}, New String() {lngNext, If(CStr(lngNext) = Trim(strCurVal), "0", "1")})
        End Function

        Private Function FnLastValue(ByVal strKey As String, ByVal strPurpose As String, ByVal strBrID As String) As Long
            Dim obj As Object = objTxn.FnExecScalar(strKey, "SELECT LastVal FROM ADM_tSeqNos WHERE Purpose=@p0 AND BrID=@p1", strPurpose, If(strBrID, ""))
            Return If(obj Is Nothing, 0, CLng(obj))
        End Function

        Private Function FnRow(ByVal Names() As String, ByVal Values() As String) As String
            Dim ds As New DataSet
            Dim dt As DataTable = ds.Tables.Add("Table")
            For Each strName As String In Names
                dt.Columns.Add(strName)
            Next
            dt.Rows.Add(Values)
            Return objManip.FnDSToXML(ds)
        End Function
    End Class
End Namespace
