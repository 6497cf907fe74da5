Imports System.Globalization
Imports System.IO
Imports System.Xml

Namespace THEMEPROCBSFRW.FRW.TTDeveloper
    ''' <summary>
    ''' DataSet / XML conversions and message texts. The XML form is the screens' own: the root
    ''' element is the DataSet, each child element a row of the table it is named after, and each
    ''' child of a row (or attribute, in attribute form) a String column. A table with no rows is
    ''' written as an empty element, so it survives the round trip.
    ''' </summary>
    Partial Public Class StrManip
        Private Shared Messages As XmlDocument

        Public Function FnXMLToDS(ByVal strXML As String, Optional ByVal strSchema As Object = "") As DataSet
            Dim ds As New DataSet
            If strXML Is Nothing OrElse strXML.Trim = "" Then Return ds
            Dim doc As New XmlDocument
            doc.LoadXml(strXML)
            FnFillDS(ds, doc.DocumentElement, If(TypeOf strSchema Is String, CStr(strSchema), ""))
            Return ds
        End Function

        Public Function FnDSToXML(ByVal ds As DataSet) As String
            Return FnWriteDS(ds, False, Nothing)
        End Function

        Public Function FnXMLInEltFrmt(ByVal ds As DataSet) As String
            Return FnWriteDS(ds, False, Nothing)
        End Function

        Public Function FnXMLInAttrFrmt(ByVal ds As DataSet) As String
            Return FnWriteDS(ds, True, Nothing)
        End Function

        ''' <summary>The text of a message code from Messages.xml; the code itself when it has none.</summary>
        Public Function FNReadResource(ByVal strCode As String, Optional ByVal strLang As String = "en-US", Optional ByVal strType As String = "MSG") As String
            If strCode Is Nothing OrElse strCode.Trim = "" Then Return ""
            If Messages Is Nothing Then
                Dim doc As New XmlDocument
                Using s As Stream = GetType(StrManip).Assembly.GetManifestResourceStream("Messages.xml")
                    doc.Load(s)
                End Using
                Messages = doc
            End If
            Dim node As XmlNode = Messages.DocumentElement.Item(strCode.Trim)
            If node Is Nothing Then Return strCode
            Return node.InnerText
        End Function

        ''' <summary>
        ''' Fills ds from the children of root, skipping the element names in Skip. A schema, when
        ''' given, is read first so its tables and column types stand; so does an inline schema.
        ''' </summary>
        Friend Shared Sub FnFillDS(ByVal ds As DataSet, ByVal root As XmlElement, ByVal strSchema As String, Optional ByVal Skip() As String = Nothing)
            ds.DataSetName = XmlConvert.DecodeName(root.LocalName)
            If strSchema <> "" Then ds.ReadXmlSchema(New StringReader(strSchema))
            For Each e As XmlElement In root.ChildNodes.OfType(Of XmlElement)()
                If e.LocalName = "schema" Then
                    ds.ReadXml(New XmlNodeReader(root))
                    Return
                End If
            Next
            For Each e As XmlElement In root.ChildNodes.OfType(Of XmlElement)()
                If Skip IsNot Nothing AndAlso Array.IndexOf(Skip, e.LocalName) >= 0 Then Continue For
                Dim strTable As String = XmlConvert.DecodeName(e.LocalName)
                Dim dt As DataTable = If(ds.Tables.Contains(strTable), ds.Tables(strTable), ds.Tables.Add(strTable))
                Dim cells As New List(Of KeyValuePair(Of String, String))
                For Each a As XmlAttribute In e.Attributes
                    cells.Add(New KeyValuePair(Of String, String)(XmlConvert.DecodeName(a.LocalName), a.Value))
                Next
                For Each c As XmlElement In e.ChildNodes.OfType(Of XmlElement)()
                    cells.Add(New KeyValuePair(Of String, String)(XmlConvert.DecodeName(c.LocalName), If(c.ChildNodes.OfType(Of XmlElement)().Any(), c.InnerXml, c.InnerText)))
                Next
                If cells.Count = 0 Then
                    If e.InnerText = "" Then Continue For
                    cells.Add(New KeyValuePair(Of String, String)(strTable, e.InnerText))
                End If
                Dim dr As DataRow = dt.NewRow()
                For Each cell As KeyValuePair(Of String, String) In cells
                    If Not dt.Columns.Contains(cell.Key) Then dt.Columns.Add(cell.Key, GetType(String))
                    Dim dc As DataColumn = dt.Columns(cell.Key)
                    If dc.DataType Is GetType(String) Then
                        dr(dc) = cell.Value
                    ElseIf cell.Value <> "" Then
                        dr(dc) = Convert.ChangeType(cell.Value, dc.DataType, CultureInfo.InvariantCulture)
                    End If
                Next
                dt.Rows.Add(dr)
            Next
            For Each dt As DataTable In ds.Tables
                For Each dc As DataColumn In dt.Columns
                    If dc.DataType IsNot GetType(String) OrElse dc.ReadOnly Then Continue For
                    For Each dr As DataRow In dt.Rows
                        If dr.RowState <> DataRowState.Deleted AndAlso IsDBNull(dr(dc)) Then dr(dc) = ""
                    Next
                Next
            Next
        End Sub

        ''' <summary>
        ''' Writes ds in element or attribute form. Between the root and the tables go the
        ''' elements Before writes; after them the raw XML After holds (both may be Nothing).
        ''' </summary>
        Friend Shared Function FnWriteDS(ByVal ds As DataSet, ByVal blnAttr As Boolean, ByVal Before As Action(Of XmlWriter), Optional ByVal strAfter As String = Nothing) As String
            Dim sb As New Text.StringBuilder
            Dim settings As New XmlWriterSettings With {.OmitXmlDeclaration = True}
            Using w As XmlWriter = XmlWriter.Create(sb, settings)
                Dim strRoot As String = If(ds Is Nothing OrElse ds.DataSetName = "", "NewDataSet", ds.DataSetName)
                w.WriteStartElement(XmlConvert.EncodeLocalName(strRoot))
                If Before IsNot Nothing Then Before(w)
                If ds IsNot Nothing Then
                    For Each dt As DataTable In ds.Tables
                        Dim strTable As String = XmlConvert.EncodeLocalName(dt.TableName)
                        If dt.Rows.Count = 0 Then
                            w.WriteStartElement(strTable)
                            w.WriteEndElement()
                        End If
                        For Each dr As DataRow In dt.Rows
                            If dr.RowState = DataRowState.Deleted Then Continue For
                            w.WriteStartElement(strTable)
                            For Each dc As DataColumn In dt.Columns
                                If blnAttr Then
                                    w.WriteAttributeString(XmlConvert.EncodeLocalName(dc.ColumnName), FnText(dr(dc)))
                                Else
                                    w.WriteElementString(XmlConvert.EncodeLocalName(dc.ColumnName), FnText(dr(dc)))
                                End If
                            Next
                            w.WriteEndElement()
                        Next
                    Next
                End If
                If strAfter IsNot Nothing Then w.WriteRaw(strAfter)
                w.WriteEndElement()
            End Using
            Return sb.ToString()
        End Function

        Private Shared Function FnText(ByVal obj As Object) As String
            If obj Is Nothing OrElse IsDBNull(obj) Then Return ""
            If TypeOf obj Is Date Then
                Dim d As Date = CDate(obj)
                Return d.ToString(If(d.TimeOfDay.Ticks = 0, "yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss"), CultureInfo.InvariantCulture)
            End If
            Return Convert.ToString(obj, CultureInfo.InvariantCulture)
        End Function
    End Class
End Namespace
