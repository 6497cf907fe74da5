Imports THEMEPROCBS.DEPOSITS_DAL

Namespace THEMEPROCBS.DEPOSITS_BL
    ''' <summary>Rules of the authorised signatories screen: a person new to the bank named, a known one stored.</summary>
    Public Class BL_Authorisedetails
        Inherits BL_AcctLinks
        ''' <summary>
        ''' A second DAL instance, used only for the AuthID lookups; the base class keeps its own
        ''' one, given in the constructor.
        ''' </summary>
        Private ReadOnly objDal As New DAL_AuthoriseDetails

        Public Sub New()
            MyBase.New(New DAL_AuthoriseDetails)
        End Sub

        ''' <summary>The AuthID entered (DEP_tAuthoriseDetl) is a stored person: "-1"; "0" with (1) the messages.</summary>
        Public Function FnAuthIDValdn(ByVal strKey As String, ByVal strXML As String) As String()
            ' Only the first row of DEP_tAuthoriseDetl is checked, with the same person rule that
            ' grid rows use.
            Return FnCheck(strKey, strXML, Sub(ds, AddMsg) FnPersonRule(strKey, ds.Tables("DEP_tAuthoriseDetl").Rows(0), AddMsg))
        End Function

        Protected Overrides Sub FnRowRules(ByVal strKey As String, ByVal ds As DataSet, ByVal dr As DataRow, ByVal AddMsg As Action(Of String, String, String))
            ' Any IfExists other than "N", blank included, counts as a known person whose AuthID
            ' must be stored; "N" only needs a last name.
            If BL_ProductEntity.FnCell(dr, "IfExists") <> "N" Then
                FnPersonRule(strKey, dr, AddMsg)
            ElseIf BL_ProductEntity.FnCell(dr, "ApplntLName") = "" Then
                AddMsg("V001", "DEP_tAuthoriseDetl", "ApplntLName")
            End If
        End Sub

        Private Sub FnPersonRule(ByVal strKey As String, ByVal dr As DataRow, ByVal AddMsg As Action(Of String, String, String))
            Dim colKeys As New Collection
            colKeys.Add(BL_ProductEntity.FnCell(dr, "AuthID"))
            ' An empty AuthID is still looked up, so it gives V002 when no stored record matches
            ' it.
            If objDal.FuncSelAuthrecords(strKey, colKeys).Tables(0).Rows.Count = 0 Then AddMsg("V002", "DEP_tAuthoriseDetl", "AuthID")
        End Sub
    End Class
End Namespace
