' Stand-in for the update service that OnlineUpdate calls (SOAP 1.1, document/literal wrapped, as
' src/WebRef/UpdateServices.vb sends it). It answers CheckForUpdate, DownloadComplete and
' RegisterUser from the request and from offer.xml, and serves the offered file to HEAD and GET.
' Usage: UpdateService.exe [port, default 18080 as in src/App.config] [offer file, default
' offer.xml beside the program]. Each request is printed on one line.
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions

Module UpdateService
    Private ReadOnly SoapNs As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
    Private ReadOnly ServiceNs As XNamespace = "http://updateserver.lormevan.example/UpdateServices/"
    Private offerFile As String

    Sub Main(ByVal args() As String)
        Dim port As String = If(args.Length > 0, args(0), "18080")
        offerFile = Path.GetFullPath(If(args.Length > 1, args(1), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "offer.xml")))
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://+:" & port & "/")
        listener.Start()
        Console.WriteLine("Update service stand-in on port " & port & ", offer " & offerFile)
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Try
                Serve(context.Request, context.Response)
            Catch ex As Exception
                Console.WriteLine("Error: " & ex.Message)
                context.Response.StatusCode = 500
            End Try
            context.Response.Close()
        Loop
    End Sub

    Private Sub Serve(ByVal request As HttpListenerRequest, ByVal response As HttpListenerResponse)
        Dim offer As XElement = XElement.Load(offerFile)
        Dim fileName As String = offer.<FileName>.Value
        If request.HttpMethod = "POST" Then
            Dim input As XElement = XDocument.Load(request.InputStream).Descendants(ServiceNs + "p_InputXML").First()
            Dim operation As String = input.Parent.Name.LocalName
            Dim reply As XElement = Answer(operation, input.Value, offer, "http://" & request.Url.Authority & "/files/" & Uri.EscapeDataString(fileName))
            Console.WriteLine(operation & " -> " & reply.<Result>.Value)
            Dim envelope As New XElement(SoapNs + "Envelope", New XElement(SoapNs + "Body",
                New XElement(ServiceNs + (operation & "Response"), New XElement(ServiceNs + (operation & "Result"), reply.ToString()))))
            Dim bytes() As Byte = New Text.UTF8Encoding(False).GetBytes(envelope.ToString())
            response.ContentType = "text/xml; charset=utf-8"
            response.ContentLength64 = bytes.Length
            response.OutputStream.Write(bytes, 0, bytes.Length)
        ElseIf request.Url.AbsolutePath = "/files/" & fileName Then
            Dim bytes() As Byte = File.ReadAllBytes(OfferedFile(fileName))
            Console.WriteLine(request.HttpMethod & " " & request.Url.AbsolutePath)
            response.ContentType = "application/octet-stream"
            response.ContentLength64 = bytes.Length
            If request.HttpMethod = "GET" Then response.OutputStream.Write(bytes, 0, bytes.Length)
        Else
            Console.WriteLine(request.HttpMethod & " " & request.Url.AbsolutePath & " -> 404")
            response.StatusCode = 404
        End If
    End Sub

    Private Function OfferedFile(ByVal fileName As String) As String
        Return Path.Combine(Path.GetDirectoryName(offerFile), "files", fileName)
    End Function

    ' The answers carry the Result strings and error numbers of src/cResult.vb.
    Private Function Answer(ByVal operation As String, ByVal inputXml As String, ByVal offer As XElement, ByVal updateUrl As String) As XElement
        Dim input As XElement = Nothing
        Try
            input = XElement.Parse(inputXml)
        Catch ex As Xml.XmlException
        End Try
        Dim guid As Guid
        Dim version As Version = Nothing
        Dim identified As Boolean = input IsNot Nothing AndAlso Guid.TryParse(input.<GUID>.Value, guid) AndAlso
            System.Version.TryParse(input.<Version>.Value, version)
        Select Case operation
            Case "CheckForUpdate"
                If Not identified OrElse input.Name <> "CheckForUpdate_In" OrElse
                        Not Regex.IsMatch(If(input.<HashGUID>.Value, ""), "^[0-9A-Fa-f]{32}$") Then
                    Return <CheckForUpdate_Out><Result>ONLINE_UPDATE_ERROR</Result><Error>1</Error></CheckForUpdate_Out>
                End If
                Dim offered As New Version(offer.<Version>.Value)
                If version.CompareTo(offered) > 0 Then
                    Return <CheckForUpdate_Out><Result>ONLINE_UPDATE_ERROR</Result><Error>5</Error></CheckForUpdate_Out>
                ElseIf version.CompareTo(offered) = 0 Then
                    Return <CheckForUpdate_Out><Result>ONLINE_UPDATE_ISUPTODATE</Result><InfoPath><%= offer.<InfoPath>.Value %></InfoPath></CheckForUpdate_Out>
                End If
                Dim md5Key As String
                Using md5 As MD5 = MD5.Create()
                    md5Key = Convert.ToBase64String(md5.ComputeHash(File.ReadAllBytes(OfferedFile(offer.<FileName>.Value))))
                End Using
                Return <CheckForUpdate_Out>
                           <Result>ONLINE_UPDATE_NEW_VERSION</Result>
                           <Version><%= offered.ToString() %></Version>
                           <UpdatePath><%= updateUrl %></UpdatePath>
                           <InfoPath><%= offer.<InfoPath>.Value %></InfoPath>
                           <MD5Key><%= md5Key %></MD5Key>
                           <FileName><%= offer.<FileName>.Value %></FileName>
                       </CheckForUpdate_Out>
            Case "DownloadComplete"
                Dim ok As Boolean = identified AndAlso input.Name = "DownloadComplete_In"
                Return <DownloadComplete_Out><Result><%= If(ok, "ONLINE_DOWNLOADCOMPLETE_OK", "ONLINE_DOWNLOAD_COMPLETE_ERROR") %></Result></DownloadComplete_Out>
            Case "RegisterUser"
                Dim ok As Boolean = input IsNot Nothing AndAlso input.Name = "RegisterUser_In"
                Return <RegisterUser_Out><Result><%= If(ok, "ONLINE_REGISTRATION_OK", "ONLINE_REGISTRATION_ERROR") %></Result></RegisterUser_Out>
            Case Else
                Throw New InvalidOperationException("Unknown operation " & operation)
        End Select
    End Function
End Module
