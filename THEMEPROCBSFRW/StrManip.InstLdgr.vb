Imports System.Globalization

Namespace THEMEPROCBSFRW.FRW.TTDeveloper
    Partial Public Class StrManip
        ''' <summary>A date given as yyyy-MM-dd or dd-MM-yyyy (the screens pass both) as yyyy-MM-dd; any other text unchanged.</summary>
        Public Shared Function FnIsoDate(ByVal strDate As String) As String
            Dim dt As Date
            If Date.TryParseExact(Trim(strDate), {"yyyy-MM-dd", "dd-MM-yyyy", "yyyy-MM-dd HH:mm:ss"}, CultureInfo.InvariantCulture, DateTimeStyles.None, dt) Then Return dt.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
            Return If(strDate, "")
        End Function
    End Class
End Namespace
