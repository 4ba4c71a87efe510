' Stand-in for the software-check SOAP web service that Getsoftware calls through
' WebReferenceGetSoftware.getsoftware. It answers each request from its webInput and the devices
' listed in devices.txt beside it. Usage: SoftwareService [port] (default 8731).
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml

Module SoftwareService
    Const SoapNamespace As String = "http://schemas.xmlsoap.org/soap/envelope/"
    Const ServiceNamespace As String = "http://msu.corp.example/SoftwareCheck/SAS_3.6.2_getLatestSoftware_V1.0"
    Const FieldNamespace As String = "java:com.example.webservice.xmlparser"
    ReadOnly ResultFields As String() = {"carrierName", "modelNumber", "newSoftwareAvailable", "releaseNotesURL"}

    Sub Main(args As String())
        Dim port As String = If(args.Length > 0, args(0), "8731")
        ' Each line: flex;modelNumber;carrierName;latest firmware;release notes URL.
        Dim devices As New Dictionary(Of String, String())
        For Each line In File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "devices.txt"))
            Dim fields = line.Split(";"c)
            If line <> "" AndAlso Not line.StartsWith("#") Then devices(fields(0)) = fields
        Next
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Console.WriteLine("listening on http://127.0.0.1:" & port & "/")
        Do
            Answer(listener.GetContext(), devices)
        Loop
    End Sub

    Sub Answer(context As HttpListenerContext, devices As Dictionary(Of String, String()))
        Dim request As New XmlDocument()
        request.Load(context.Request.InputStream)
        Dim names As New XmlNamespaceManager(request.NameTable)
        names.AddNamespace("s", ServiceNamespace)
        names.AddNamespace("f", FieldNamespace)
        Dim input As XmlNode = request.SelectSingleNode("//s:service/s:webInput", names)
        Dim originator = Field(input, names, "originator")
        Dim flex = Field(input, names, "flex")
        Dim firmware = Field(input, names, "firmware")

        ' A request that names no device gets no result; an unknown device gets an empty model.
        Dim result As String() = Nothing
        If flex <> "" Then
            result = {"", "", "false", ""}
            If devices.ContainsKey(flex) Then
                Dim device = devices(flex)
                result = {device(2), device(1), (firmware <> device(3)).ToString().ToLower(), device(4)}
            End If
        End If
        Console.WriteLine("originator=" & originator & " flex=" & flex & " firmware=" & firmware & " -> " &
                          If(result Is Nothing, "no result", "modelNumber=" & result(1) & " newSoftwareAvailable=" & result(2)))

        Dim body As New StringBuilder()
        Using writer = XmlWriter.Create(body, New XmlWriterSettings With {.OmitXmlDeclaration = True})
            writer.WriteStartElement("soap", "Envelope", SoapNamespace)
            writer.WriteStartElement("soap", "Body", SoapNamespace)
            writer.WriteStartElement("serviceResponse", ServiceNamespace)
            If result IsNot Nothing Then
                writer.WriteStartElement("result", ServiceNamespace)
                For i = 0 To ResultFields.Length - 1
                    writer.WriteElementString(ResultFields(i), FieldNamespace, result(i))
                Next
            End If
            writer.WriteEndDocument()
        End Using
        Dim bytes = Encoding.UTF8.GetBytes(body.ToString())
        context.Response.ContentType = "text/xml; charset=utf-8"
        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
        context.Response.Close()
    End Sub

    ' The element's text, or Nothing when it is missing or sent as xsi:nil.
    Function Field(input As XmlNode, names As XmlNamespaceManager, name As String) As String
        Dim element = CType(input.SelectSingleNode("f:" & name, names), XmlElement)
        If element Is Nothing OrElse element.GetAttribute("nil", "http://www.w3.org/2001/XMLSchema-instance") = "true" Then Return Nothing
        Return element.InnerText
    End Function
End Module
