Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Xml.Linq
Imports TTDataAccess.FRW.TTDataAccess
Imports THEMEPROCBSFRW.FRW.CBS_Config

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A fresh database for a test class: the file is removed before the class runs. A System.Web page
''' (OM_DepInstLdgr) puts System.Web's configuration system in place, which in the test host finds no
''' program settings, so each class also starts again from the test program's own.
''' </summary>
Public Class FreshDatabase
    Private Shared ReadOnly ConfigSystem As Reflection.FieldInfo = GetType(System.Configuration.ConfigurationManager).GetField("configSystem", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
    Private Shared ReadOnly ProgramConfig As Object = ConfigSystem.GetValue(Nothing)

    Public Sub New()
        ConfigSystem.SetValue(Nothing, ProgramConfig)
        SqliteFile.Delete()
    End Sub
End Class

''' <summary>Requests built as the page builds them, replies read back, and SQL on the test database.</summary>
Public Module Screen
    Public ReadOnly Property SqliteFile As FileInfo
        Get
            Return New FileInfo(Regex.Match(New CBS_Config().GetCnStr(), "Data Source=([^;]+)").Groups(1).Value)
        End Get
    End Property

    ''' <summary>
    ''' The template with each "name=value" applied: an event (evOprtnTag=NC) or a field
    ''' (SAM_tProductMst.PrdID=SB01) of the first row of its table.
    ''' </summary>
    Public Function Req(ByVal template As String, ByVal ParamArray sets() As String) As String
        Dim doc As XDocument = XDocument.Parse(template)
        For Each s As String In sets
            Dim name As String = s.Substring(0, s.IndexOf("="c)), value As String = s.Substring(s.IndexOf("="c) + 1)
            Dim parts() As String = name.Split("."c)
            Dim row As XElement = If(parts.Length = 1, doc.Root.Element("EVENTVAR"), doc.Root.Element(parts(0)))
            Dim cell As XElement = row.Element(parts.Last())
            If cell Is Nothing Then
                row.Add(New XElement(parts.Last(), value))
            Else
                cell.Value = value
            End If
        Next
        Return doc.ToString(SaveOptions.DisableFormatting)
    End Function

    ''' <summary>A value of the reply: an event (evRecPending) or a field of the first row of a table.</summary>
    Public Function Value(ByVal reply As String, ByVal name As String) As String
        Dim parts() As String = name.Split("."c)
        Dim row As XElement = XDocument.Parse(reply).Root.Element(If(parts.Length = 1, "EVENTVAR", parts(0)))
        Return row.Element(parts.Last()).Value
    End Function

    ''' <summary>The message codes of a reply, in order.</summary>
    Public Function Codes(ByVal reply As String) As String()
        Return XDocument.Parse(reply).Descendants("MSGCODE").Select(Function(e) e.Value).ToArray()
    End Function

    Public Function Sql(ByVal query As String, ByVal ParamArray values() As Object) As DataTable
        Dim txn As New DAComCon
        txn.FuncCreateConnection("TEST", New CBS_Config().GetCnStr())
        Try
            Return txn.FnExecQuery("TEST", query, values).Tables(0)
        Finally
            txn.FuncCloseConnection("TEST")
        End Try
    End Function

    Public Function Scalar(ByVal query As String, ByVal ParamArray values() As Object) As String
        Dim dt As DataTable = Sql(query, values)
        Return If(dt.Rows.Count = 0, Nothing, Convert.ToString(dt.Rows(0)(0)))
    End Function
End Module
