Imports System.IO
Imports System.Reflection

''' <summary>
''' Does the page's part for one request: Start.exe [--schema FILE] [--caption FILE] CLASS METHOD
''' [ARG ...] &lt; request.xml. It creates the OM class (its full name), hands it the screen's schema
''' and caption XML when given, calls the method with the request XML (stdin) and the extra
''' arguments in their order (control and event of FnCallFrmUIEvent, purpose of FnRtnListItem,
''' the override flag), and prints what comes back: each element of a String() on its own line.
''' </summary>
Module Program
    Function Main(ByVal args() As String) As Integer
        Dim rest As New List(Of String)(args)
        Dim props As New Dictionary(Of String, String)
        For Each opt As String() In {New String() {"--schema", "ScrXmlSchema"}, New String() {"--caption", "ScrXmlCaption"}}
            Dim i As Integer = rest.IndexOf(opt(0))
            If i >= 0 AndAlso i + 1 < rest.Count Then
                props(opt(1)) = File.ReadAllText(rest(i + 1))
                rest.RemoveRange(i, 2)
            End If
        Next
        If rest.Count < 2 Then
            Console.Error.WriteLine("usage: Start.exe [--schema FILE] [--caption FILE] CLASS METHOD [ARG ...] < request.xml")
            Return 2
        End If
        Dim omType As Type = GetType(OM_DEPOSITS.OM_SpecialInfo).Assembly.GetType(rest(0), True, True)
        Dim om As Object = Activator.CreateInstance(omType)
        For Each kv As KeyValuePair(Of String, String) In props
            Dim prop As PropertyInfo = omType.GetProperty(kv.Key)
            If prop IsNot Nothing Then prop.SetValue(om, kv.Value, Nothing)
        Next
        Dim extra As New Queue(Of String)(rest.Skip(2))
        Dim method As MethodInfo = omType.GetMethods().Where(Function(m) String.Equals(m.Name, rest(1), StringComparison.OrdinalIgnoreCase)).OrderByDescending(Function(m) m.GetParameters().Length).First()
        Dim request As String = Console.In.ReadToEnd()
        Dim values As New List(Of Object)
        For Each p As ParameterInfo In method.GetParameters()
            If p.Name.ToLower().Contains("xml") Then
                values.Add(request)
            ElseIf extra.Count > 0 Then
                values.Add(If(p.ParameterType Is GetType(Boolean), CObj(CBool(extra.Dequeue())), extra.Dequeue()))
            ElseIf p.IsOptional Then
                values.Add(p.DefaultValue)
            Else
                values.Add(If(p.ParameterType Is GetType(Boolean), CObj(False), "False"))
            End If
        Next
        Dim result As Object = method.Invoke(om, values.ToArray())
        If TypeOf result Is String() Then
            For Each item As String In CType(result, String())
                Console.WriteLine(item)
            Next
        Else
            Console.WriteLine(If(result, "(nothing)"))
        End If
        Return 0
    End Function
End Module
