' Stand-in for the CookComputing.XmlRpc library, which no package registry here serves. It holds
' only the members vpwidget calls: the request and response interfaces and a server protocol that
' answers an XML-RPC methodCall by calling the public method of that name on the serving object.
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Xml

Namespace CookComputing.XmlRpc
    Public Interface IHttpRequest
        ReadOnly Property InputStream As Stream
        ReadOnly Property HttpMethod As String
    End Interface

    Public Interface IHttpResponse
        Property ContentType As String
        ReadOnly Property Output As TextWriter
        ReadOnly Property OutputStream As Stream
        Property StatusCode As Integer
        Property StatusDescription As String
    End Interface

    Public MustInherit Class XmlRpcHttpServerProtocol
        ''' <summary>
        ''' Accepts POST only. An unknown method, wrong arguments or a method that throws are
        ''' answered with an XML-RPC fault.
        ''' </summary>
        Public Sub HandleHttpRequest(ByVal req As IHttpRequest, ByVal resp As IHttpResponse)
            If req.HttpMethod <> "POST" Then
                resp.StatusCode = 405
                resp.StatusDescription = "Method Not Allowed"
                Return
            End If
            Dim body As String
            Try
                Dim doc As New XmlDocument
                doc.XmlResolver = Nothing
                doc.Load(req.InputStream)
                Dim name As String = doc.SelectSingleNode("/methodCall/methodName").InnerText.Trim
                Dim args As New List(Of Object)
                For Each v As XmlNode In doc.SelectNodes("/methodCall/params/param/value")
                    args.Add(fromValue(v))
                Next
                body = "<params><param>" & toValue(invoke(name, args.ToArray)) & "</param></params>"
            Catch ex As Exception
                If TypeOf ex Is TargetInvocationException AndAlso ex.InnerException IsNot Nothing Then ex = ex.InnerException
                body = String.Format("<fault><value><struct><member><name>faultCode</name><value><int>1</int></value></member>" &
                    "<member><name>faultString</name>{0}</member></struct></value></fault>", toValue(ex.Message))
            End Try
            Dim data() As Byte = Encoding.UTF8.GetBytes("<?xml version=""1.0""?><methodResponse>" & body & "</methodResponse>")
            resp.ContentType = "text/xml"
            resp.OutputStream.Write(data, 0, data.Length)
        End Sub

        Private Function invoke(ByVal name As String, ByVal args() As Object) As Object
            ' Any public instance method that matches by name and argument count can be called
            ' here, inherited ones included. The library itself serves only methods marked with
            ' its XmlRpcMethod attribute.
            For Each m As MethodInfo In Me.GetType().GetMethods(BindingFlags.Public Or BindingFlags.Instance)
                Dim ps() As ParameterInfo = m.GetParameters()
                If m.Name <> name OrElse ps.Length <> args.Length Then Continue For
                Dim conv(args.Length - 1) As Object
                For i As Integer = 0 To args.Length - 1
                    conv(i) = Convert.ChangeType(args(i), ps(i).ParameterType, Globalization.CultureInfo.InvariantCulture)
                Next
                Return m.Invoke(Me, conv)
            Next
            Throw New MissingMethodException("No method " & name & " taking " & args.Length & " arguments")
        End Function

        Private Shared Function fromValue(ByVal v As XmlNode) As Object
            Dim t As XmlNode = v.FirstChild
            If t Is Nothing OrElse t.NodeType <> XmlNodeType.Element Then Return v.InnerText
            Dim inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
            ' Only int, i4, boolean, double and string are read here. The library also reads
            ' dateTime.iso8601, base64, struct and array, which here end in a fault.
            Select Case t.Name
                Case "i4", "int" : Return Integer.Parse(t.InnerText.Trim, inv)
                Case "boolean" : Return t.InnerText.Trim = "1"
                Case "double" : Return Double.Parse(t.InnerText.Trim, inv)
                Case "string" : Return t.InnerText
            End Select
            Throw New ArgumentException("Unsupported XML-RPC type: " & t.Name)
        End Function

        Private Shared Function toValue(ByVal o As Object) As String
            Dim inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
            If TypeOf o Is Integer Then Return "<value><i4>" & CInt(o).ToString(inv) & "</i4></value>"
            If TypeOf o Is Boolean Then Return "<value><boolean>" & If(CBool(o), "1", "0") & "</boolean></value>"
            If TypeOf o Is Double Then Return "<value><double>" & CDbl(o).ToString("R", inv) & "</double></value>"
            Return "<value><string>" & Security.SecurityElement.Escape(If(o Is Nothing, "", o.ToString)) & "</string></value>"
        End Function
    End Class
End Namespace
