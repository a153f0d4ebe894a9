' Runs the built program under Mono as a user does: its own registry folder (also its XDG_CONFIG_HOME, where the
' stand-in's certificate is trusted) and working folder, the download server stand-in when asked for, and each
' dialog answered in turn by its title (xdotool, on the Xvfb display).
Public Class InstallerTests
    Implements IDisposable

    Private ReadOnly Bin As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' Each test instance gets its own random temp folder. It serves as the Mono registry, as
    ''' XDG_CONFIG_HOME and as the parent of the working folder, so Dispose can remove everything
    ''' with a single delete.
    ''' </summary>
    Private ReadOnly Registry As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    Private ReadOnly Work As String = Directory.CreateDirectory(Path.Combine(Registry, "work")).FullName
    ''' <summary>
    ''' This folder is created up front so tests can seed entries with AddUninstallEntry, and so
    ''' Installed reads an empty list rather than failing.
    ''' </summary>
    Private ReadOnly Uninstall As String = Directory.CreateDirectory(Path.Combine(Registry, "LocalMachine/software/microsoft/windows/currentversion/uninstall")).FullName
    Private ReadOnly Port As Integer = FreePort()
    Private ReadOnly Output As New Text.StringBuilder
    Private ReadOnly Started As New List(Of Process)

    ''' <summary>
    ''' Binding to port 0 makes the OS pick an unused loopback port. Stopping the listener releases
    ''' it again for the stub server and for http_proxy.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
    End Function

    Private Sub AddUninstallEntry(name As String, version As String)
        ' Keys are laid out here the way this registry folder is read elsewhere in this class: one
        ' lowercase folder per key, holding values.xml.
        Dim key = Directory.CreateDirectory(Path.Combine(Uninstall, name.ToLower)).FullName
        Call <values>
                 <value name="DisplayName" type="string"><%= name %></value>
                 <value name="DisplayVersion" type="string"><%= version %></value>
             </values>.Save(Path.Combine(key, "values.xml"))
    End Sub

    Private Function ClassesRootValue(key As String) As String
        ' A key's default value is stored with an empty name. For example, the ".etp" key yields
        ' its unnamed value, "easytranscript Transkript".
        Return XElement.Load(Path.Combine(Registry, "ClassesRoot", key.ToLower, "values.xml")).<value>.First(Function(v) v.@name = "").Value
    End Function

    Private Function Start(exe As String, Optional arguments As String = "") As Process
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(Bin, exe) & """ " & arguments) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = Work}
        ' MONO_REGISTRY_PATH and XDG_CONFIG_HOME point at the same temp folder, so the stub's
        ' certificate is trusted only inside this test's folder.
        info.EnvironmentVariables("MONO_REGISTRY_PATH") = Registry
        info.EnvironmentVariables("XDG_CONFIG_HOME") = Registry
        ' Every process gets this proxy. The stub, when started, listens on Port and logs each
        ' CONNECT and GET it receives.
        info.EnvironmentVariables("http_proxy") = "http://127.0.0.1:" & Port
        Start = Process.Start(info)
        ' Output lines arrive on another thread, so appends are locked. Assertion messages and the
        ' request checks read this shared buffer.
        AddHandler Start.OutputDataReceived, Sub(sender, e)
                                                 SyncLock Output
                                                     Output.AppendLine(e.Data)
                                                 End SyncLock
                                             End Sub
        Start.BeginOutputReadLine()
        Started.Add(Start)
    End Function

    Private Shared Function Xdotool(arguments As String) As String
        Dim p = Process.Start(New ProcessStartInfo("xdotool", arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Xdotool = p.StandardOutput.ReadToEnd().Trim()
        p.WaitForExit()
    End Function

    ''' <summary>Runs the program, answers each "title:key" dialog in this order, then waits for the program to end by itself.</summary>
    Private Sub Run(serve As Boolean, ParamArray dialogs As String())
        If serve Then Start("stubs.exe", Port.ToString())
        Dim program = Start("easytranscriptInstaller.exe")
        For Each dialog In dialogs
            ' Each dialog gets its own 60-second deadline, counted from when the search for that
            ' dialog starts.
            Dim title = dialog.Split(":"c)(0), answered = False, deadline = Now.AddSeconds(60)
            Do
                Dim window = Xdotool("search --onlyvisible --name ""^" & title & "$""")
                ' Leave only after a key has been sent and the window is gone. A dialog that stays
                ' open gets the key again on the next pass.
                If window = "" AndAlso answered Then Exit Do
                ' xdotool prints nothing when focusing and sending the key succeed. Only the first
                ' window ID is used when several windows match.
                If window <> "" Then answered = Xdotool("windowfocus --sync " & window.Split(ChrW(10))(0) & " key " & dialog.Split(":"c)(1)) = ""
                Assert.True(Now < deadline, "no dialog " & title & " was answered; output: " & Output.ToString())
                Threading.Thread.Sleep(500)
            Loop
        Next
        ' After the last dialog, the program must exit within 30 seconds.
        Assert.True(program.WaitForExit(30000), "the program did not end")
    End Sub

    Private ReadOnly Property Installed As String
        Get
            ' This gives the lowercase key names, sorted and joined with "|", such as "java 8
            ' update 431|vlc media player". With no entries it gives "".
            Return String.Join("|", Directory.GetDirectories(Uninstall).Select(AddressOf Path.GetFileName).OrderBy(Function(name) name))
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each p In Started
            If Not p.HasExited Then p.Kill()
        Next
        ' Deleting the folder also removes the certificate trusted under XDG_CONFIG_HOME.
        Directory.Delete(Registry, True)
    End Sub

    <Fact>
    Public Sub AnsweringNoRegistersTheFileTypesAndEnds()
        ' Escape declines the prerequisites dialog. No stub is started for this test.
        Run(False, "prerequisites:Escape", "Success:Return")
        Dim command = """" & Path.Combine(Bin, "easytranscript.exe") & """ ""%1"""
        For Each type In {".etp=easytranscript Transkript", ".etm=easytranscript Projekt"}
            Dim extension = type.Split("="c)(0), name = type.Split("="c)(1)
            Assert.Equal(name, ClassesRootValue(extension))
            Assert.Equal(command, ClassesRootValue(name & "/shell/open/command"))
            Assert.Equal("""" & Path.Combine(Bin, "easytranscript.ico") & """", ClassesRootValue(name & "/DefaultIcon"))
        Next
    End Sub

    <Fact>
    Public Sub NothingInstalledDownloadsAndInstallsVlcThenJava()
        Run(True, "prerequisites:Return", "VLC Setup:Return", "Java Setup:Return", "Success:Return")
        ' (?s) lets .* span request lines, so the check only requires the VLC download to come
        ' before the Java one.
        Assert.Matches("(?s)CONNECT www.vendor.example:443 .*GET /easydownloads/installer/VLC64.exe .*CONNECT www.vendor.example:443 .*GET /easydownloads/installer/Java64.exe ", Output.ToString())
        Assert.Equal("java 8 update 431|vlc media player", Installed)
    End Sub

    <Fact>
    Public Sub Java5IsUpdatedAlone()
        AddUninstallEntry("VLC media player", "3.0.20")
        AddUninstallEntry("Java 5 Update 22", "5.0.220")
        Run(True, "prerequisites:Return", "Java Setup:Return", "Success:Return")
        ' With VLC 3.0.20 already present, the whole log must be exactly one CONNECT followed by
        ' one Java GET.
        Assert.Matches("^CONNECT www.vendor.example:443 HTTP/1.[01]\s+GET /easydownloads/installer/Java64.exe HTTP/1.[01]$", Output.ToString().Trim())
    End Sub

    <Fact>
    Public Sub CurrentVlcAndJavaNeedNoDownload()
        AddUninstallEntry("VLC media player", "3.0.20")
        AddUninstallEntry("Java 8 Update 401", "8.0.4010.10")
        Run(True, "prerequisites:Return", "Success:Return")
        ' An empty log means no request reached the stub at all.
        Assert.Equal("", Output.ToString().Trim())
    End Sub

    <Fact>
    Public Sub CancelledInstallerEndsInError()
        Run(True, "prerequisites:Return", "VLC Setup:Escape", "Error:Return")
        Assert.DoesNotContain("Java64", Output.ToString())
        Assert.Equal("", Installed)
    End Sub

    <Fact>
    Public Sub UnreadableUninstallListWarnsAndGoesOn()
        ' With the uninstall key missing, a Warning dialog is expected before the prerequisites
        ' dialog.
        Directory.Delete(Uninstall)
        Run(False, "Warning:Return", "prerequisites:Escape", "Success:Return")
    End Sub

    <Fact>
    Public Sub FailedDownloadEndsInNoConnectionError()
        ' No stub is listening on the proxy port, so the download cannot connect and the run ends
        ' with an Error dialog.
        Run(False, "prerequisites:Return", "Error:Return")
        Assert.Equal("", Installed)
    End Sub
End Class
