Imports System.Xml
Imports THEMEPROCBSFRW.FRW.TTDeveloper

Namespace THEMEPROCBSFRW.FRW.TTXMLMessage
    Partial Public Class clsXMLMessage
        ''' <summary>
        ''' The text of a message code with its "|" filled by the caption of a field of the screen's caption XML, the table
        ''' matched without regard to case (the screens name it DEP_... and Dep_...); the field name when it has none.
        ''' </summary>
        Public Function FnGetMsg(ByVal strCode As String, ByVal strLang As String, ByVal strField As String, ByVal strTable As String, ByVal strCaptionXml As String) As String
            Dim root As XmlElement = FnRoot(strCaptionXml)
            If root IsNot Nothing Then
                Dim node As XmlNode = root.SelectSingleNode("descendant-or-self::*[translate(local-name(),'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')='" & UCase(strTable) & "']")
                If node IsNot Nothing Then strTable = node.LocalName
            End If
            Return FnAssgnMsgParam(FnReadCaption(strCaptionXml, strTable, strField), New StrManip().FNReadResource(strCode, strLang, "MSG"))
        End Function
    End Class
End Namespace
