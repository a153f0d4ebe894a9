' Stand-in for the vendor's download server and for the VLC and Java installers that it serves.
' "stubs.exe PORT" is the server: on 127.0.0.1:PORT it answers GET /easydownloads/installer/<name>.exe
' (also as a proxy's request with the whole URL) with the bytes of this very program, 404 for anything else,
' and writes each request line to its output. As a proxy it also takes CONNECT and then speaks HTTPS itself,
' with a certificate for www.vendor.example that it makes at start and adds to this user's Mono trust store
' (under XDG_CONFIG_HOME), as a certificate authority would vouch for the vendor's. Started under the name
' VLCInstaller.exe or JavaInstaller.exe, it is that product's installer: it asks, and on Yes writes the
' product's Uninstall entry to the registry.
Module Stubs
    Sub Main(args As String())
        If args.Length > 0 Then Serve(CInt(args(0))) Else Install(Path.GetFileName(Application.ExecutablePath))
    End Sub

    Sub Serve(port As Integer)
        Dim installer = File.ReadAllBytes(Application.ExecutablePath)
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Dim certificate = TrustedCertificate("www.vendor.example")
        Do
            Using client = listener.AcceptTcpClient(), stream = client.GetStream()
                Answer(stream, installer, certificate)
            End Using
        Loop
    End Sub

    Sub Answer(stream As Stream, installer As Byte(), certificate As X509Certificate2)
        Dim reader As New StreamReader(stream)
        Dim request = reader.ReadLine()
        Console.WriteLine(request)
        Do While reader.ReadLine() <> ""
        Loop
        Dim target = If(request, "").Split(" "c)
        If target(0) = "CONNECT" Then
            Dim established = Text.Encoding.ASCII.GetBytes("HTTP/1.0 200 Connection established" & vbCrLf & vbCrLf)
            stream.Write(established, 0, established.Length)
            Using secure As New Security.SslStream(stream)
                secure.AuthenticateAsServer(certificate)
                Answer(secure, installer, certificate)
            End Using
            Return
        End If
        Dim found = target.Length > 2 AndAlso target(0) = "GET" AndAlso
            Text.RegularExpressions.Regex.IsMatch(target(1), "^(http://[^/]+)?/easydownloads/installer/[^/]+\.exe$")
        Dim body = If(found, installer, New Byte() {})
        Dim header = Text.Encoding.ASCII.GetBytes(If(found, "HTTP/1.0 200 OK", "HTTP/1.0 404 Not Found") & vbCrLf &
            "Content-Length: " & body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
        stream.Write(header, 0, header.Length)
        stream.Write(body, 0, body.Length)
    End Sub

    Function TrustedCertificate(host As String) As X509Certificate2
        Dim key As Cryptography.RSACryptoServiceProvider, parameters As Cryptography.RSAParameters
        Do ' Mono.Security writes a key part that starts with a zero byte in a form that Mono's TLS refuses
            key = New Cryptography.RSACryptoServiceProvider(2048)
            parameters = key.ExportParameters(True)
        Loop While {parameters.D, parameters.DP, parameters.DQ, parameters.InverseQ}.Any(Function(part) part(0) = 0)
        Dim builder As New Mono.Security.X509.X509CertificateBuilder(3) With {
            .SubjectName = "CN=" & host, .IssuerName = "CN=" & host, .SubjectPublicKey = key, .SerialNumber = {1},
            .NotBefore = Now.AddDays(-1), .NotAfter = Now.AddDays(1), .Hash = "SHA256"}
        builder.Extensions.Add(New Mono.Security.X509.Extensions.SubjectAltNameExtension(Nothing, {host}, Nothing, Nothing))
        Dim certificate As New Mono.Security.X509.X509Certificate(builder.Sign(key))
        Mono.Security.X509.X509StoreManager.NewCurrentUser.TrustedRoot.Import(certificate)
        Dim pkcs12 As New Mono.Security.X509.PKCS12() With {.Password = "stub"}
        pkcs12.AddCertificate(certificate)
        pkcs12.AddPkcs8ShroudedKeyBag(key)
        Return New X509Certificate2(pkcs12.GetBytes(), "stub")
    End Function

    Sub Install(fileName As String)
        Dim product = If(fileName.StartsWith("VLC"), "VLC", "Java")
        If MessageBox.Show("Install " & product & "?", product & " Setup", MessageBoxButtons.YesNo) <> DialogResult.Yes Then Return
        Dim name = If(product = "VLC", "VLC media player", "Java 8 Update 431")
        Using key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & name)
            key.SetValue("DisplayName", name)
            key.SetValue("DisplayVersion", If(product = "VLC", "3.0.21", "8.0.4310.10"))
        End Using
    End Sub
End Module
