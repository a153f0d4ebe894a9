' Stand-in for the vendor's download server and for the VLC and Java installers that it serves.
' "stubs.exe PORT" is the server: on 127.0.0.1:PORT it answers GET /easydownloads/installer/<name>.exe
' (also as a proxy's request with the whole URL) with the bytes of this very program, 404 for anything else,
' and writes each request line to its output. Started under the name VLCInstaller.exe or JavaInstaller.exe,
' it is that product's installer: it asks, and on Yes writes the product's Uninstall entry to the registry.
Module Stubs
    Sub Main(args As String())
        If args.Length > 0 Then Serve(CInt(args(0))) Else Install(Path.GetFileName(Application.ExecutablePath))
    End Sub

    Sub Serve(port As Integer)
        Dim installer = File.ReadAllBytes(Application.ExecutablePath)
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Do
            Using client = listener.AcceptTcpClient(), stream = client.GetStream()
                Dim reader As New StreamReader(stream)
                Dim request = reader.ReadLine()
                Console.WriteLine(request)
                Do While reader.ReadLine() <> ""
                Loop
                Dim target = If(request, "").Split(" "c)
                Dim found = target.Length > 2 AndAlso target(0) = "GET" AndAlso
                    Text.RegularExpressions.Regex.IsMatch(target(1), "^(http://[^/]+)?/easydownloads/installer/[^/]+\.exe$")
                Dim body = If(found, installer, New Byte() {})
                Dim header = Text.Encoding.ASCII.GetBytes(If(found, "HTTP/1.0 200 OK", "HTTP/1.0 404 Not Found") & vbCrLf &
                    "Content-Length: " & body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                stream.Write(header, 0, header.Length)
                stream.Write(body, 0, body.Length)
            End Using
        Loop
    End Sub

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
