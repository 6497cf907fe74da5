Imports System.Xml
Imports THEMEPROCBSFRW.FRW.TTDeveloper

Namespace THEMEPROCBSFRW.FRW.TTXMLMessage
    ''' <summary>
    ''' The request/reply XML of every screen:
    ''' &lt;DETAIL&gt;&lt;EVENTVAR&gt;&lt;evUsrId&gt;..&lt;/evUsrId&gt;...&lt;/EVENTVAR&gt; the screen's tables
    ''' &lt;ERRMSG&gt;&lt;MSG&gt;&lt;MSGCODE/&gt;&lt;MSGTYPE/&gt;&lt;MSGDESC/&gt;&lt;CTRLID/&gt;&lt;/MSG&gt;...&lt;/ERRMSG&gt;&lt;/DETAIL&gt;.
    ''' The event values travel in the entity collection (colnEntVar(0), keyed by name without regard
    ''' to case, each item {name, value}, the value XML text as the request carries it; a value a screen
    ''' sets goes into the reply as it stands); the tables in a DataSet; the messages as the ERRMSG XML.
    ''' </summary>
    Partial Public Class clsXMLMessage
        Public Const EventTag As String = "EVENTVAR"
        Public Const EmptyMessages As String = "<ERRMSG></ERRMSG>"

        ''' <summary>Splits a request into the event collection, the screen DataSet and its messages.</summary>
        Public Function FuncGetXMLString(ByVal strXML As String, ByRef colnEntVar() As Collection, ByRef dsScr As DataSet, ByRef strErrMsg As String, Optional ByVal strSchema As String = "") As Boolean
            Dim coln As New Collection
            colnEntVar = New Collection() {coln}
            dsScr = New DataSet
            strErrMsg = EmptyMessages
            Dim root As XmlElement = FnRoot(strXML)
            If root Is Nothing Then Return False
            For Each e As XmlElement In FnEvents(root)
                If Not coln.Contains(e.LocalName) Then coln.Add(New String() {e.LocalName, e.InnerXml}, e.LocalName)
            Next
            If root.Item("ERRMSG") IsNot Nothing Then strErrMsg = root.Item("ERRMSG").OuterXml
            StrManip.FnFillDS(dsScr, root, If(strSchema, ""), New String() {EventTag, "ERRMSG"})
            Return True
        End Function

        ''' <summary>The same split, with the event values as the columns of dsEvent.Tables(0).Rows(0).</summary>
        Public Function FuncGetXMLString(ByVal strXML As String, ByRef dsEvent As DataSet, ByRef dsScr As DataSet, ByRef strErrMsg As String) As Boolean
            Dim coln() As Collection = Nothing
            FuncGetXMLString(strXML, coln, dsScr, strErrMsg)
            dsEvent = New DataSet
            Dim dt As DataTable = dsEvent.Tables.Add(EventTag)
            Dim dr As DataRow = dt.NewRow()
            For Each item As String() In coln(0)
                dt.Columns.Add(item(0), GetType(String))
                dr(item(0)) = item(1)
            Next
            dt.Rows.Add(dr)
            Return True
        End Function

        ''' <summary>Builds the reply: the events, the tables of ds and the messages.</summary>
        Public Function FuncSetXMLString(ByVal colnEntVar() As Collection, ByVal ds As DataSet, ByVal strErrMsg As String) As String
            Return StrManip.FnWriteDS(ds, False, Sub(w)
                                                      w.WriteStartElement(EventTag)
                                                      If colnEntVar IsNot Nothing AndAlso colnEntVar.Length > 0 AndAlso colnEntVar(0) IsNot Nothing Then
                                                          For Each item As String() In colnEntVar(0)
                                                              w.WriteStartElement(item(0))
                                                              w.WriteRaw(If(item(1), ""))
                                                              w.WriteEndElement()
                                                          Next
                                                      End If
                                                      w.WriteEndElement()
                                                  End Sub, FnErrNode(strErrMsg).OuterXml)
        End Function

        ''' <summary>Adds one message to the ERRMSG list and returns the new list.</summary>
        Public Function FuncAppendMessage(ByVal strErrMsg As String, ByVal strCode As Object, ByVal strType As String, ByVal strText As String, Optional ByVal strCtrl As String = "") As String
            Dim node As XmlElement = FnErrNode(strErrMsg)
            Dim msg As XmlElement = node.OwnerDocument.CreateElement("MSG")
            For Each pair As String() In {New String() {"MSGCODE", Convert.ToString(strCode)}, New String() {"MSGTYPE", strType}, New String() {"MSGDESC", strText}, New String() {"CTRLID", strCtrl}}
                msg.AppendChild(node.OwnerDocument.CreateElement(pair(0))).InnerText = If(pair(1), "")
            Next
            node.AppendChild(msg)
            Return node.OuterXml
        End Function

        ''' <summary>The caption of a field from the screen's caption XML (table element, field element); the field name when it has none.</summary>
        Public Shared Function FnReadCaption(ByVal strCaptionXml As String, ByVal strTable As String, ByVal strField As String) As String
            Dim root As XmlElement = FnRoot(strCaptionXml)
            If root IsNot Nothing Then
                Dim node As XmlNode = root.SelectSingleNode("descendant-or-self::*[local-name()='" & strTable & "']/*[local-name()='" & strField & "']")
                If node IsNot Nothing AndAlso node.InnerText <> "" Then Return node.InnerText
            End If
            Return strField
        End Function

        ''' <summary>Fills each "|" of a message text, in order, with the "|"-separated parameters; unfilled places become empty.</summary>
        Public Shared Function FnAssgnMsgParam(ByVal strParams As String, ByVal strText As String) As String
            Dim parts() As String = If(strParams, "").Split("|"c)
            Return String.Concat(If(strText, "").Split("|"c).Select(Function(piece, i) If(i = 0, "", If(i <= parts.Length, parts(i - 1), "")) & piece))
        End Function

        ''' <summary>The inner XML of the first &lt;strTag&gt; element in strXML; "" when there is none.</summary>
        Public Shared Function GetTagValue(ByVal strXML As String, ByVal strTag As String) As String
            If strXML Is Nothing Then Return ""
            Dim start As Integer = strXML.IndexOf("<" & strTag & ">")
            If start < 0 Then Return ""
            start += strTag.Length + 2
            Dim finish As Integer = strXML.IndexOf("</" & strTag & ">", start)
            If finish < 0 Then Return ""
            Return strXML.Substring(start, finish - start)
        End Function

        Private Shared Function FnEvents(ByVal root As XmlElement) As IEnumerable(Of XmlElement)
            If root.Item(EventTag) Is Nothing Then Return New XmlElement() {}
            Return root.Item(EventTag).ChildNodes.OfType(Of XmlElement)()
        End Function

        Private Shared Function FnRoot(ByVal strXML As String) As XmlElement
            If strXML Is Nothing OrElse strXML.Trim = "" Then Return Nothing
            Dim doc As New XmlDocument
            doc.LoadXml(strXML)
            Return doc.DocumentElement
        End Function

        ''' <summary>The ERRMSG element a message string holds (itself, or within a whole reply); a new empty one otherwise.</summary>
        Private Shared Function FnErrNode(ByVal strErrMsg As String) As XmlElement
            Dim root As XmlElement = Nothing
            Try
                root = FnRoot(strErrMsg)
            Catch ex As XmlException
            End Try
            If root IsNot Nothing AndAlso root.LocalName <> "ERRMSG" Then root = root.SelectSingleNode("descendant::ERRMSG")
            If root Is Nothing Then root = FnRoot(EmptyMessages)
            Return root
        End Function
    End Class
End Namespace
