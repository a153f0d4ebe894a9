Imports System.ComponentModel
Imports System.Net

Public Class Form1
    ''' <summary>
    ''' Single client reused for every download; its progress and completion events drive the whole
    ''' install chain, so only one download may run at a time.
    ''' </summary>
    Dim WithEvents web As New WebClient()
    ''' <summary>
    ''' Waits for the running installer off the UI thread so the form stays responsive; its
    ''' completion handler decides the next step.
    ''' </summary>
    Dim WithEvents waiter As BackgroundWorker = New BackgroundWorker
    ''' <summary>
    ''' Installer process started after a download finishes; the worker blocks on it until it exits.
    ''' </summary>
    Dim installer As Process

    ''' <summary>
    ''' Must be set for each download, because the completion handler starts whatever file this
    ''' points to.
    ''' </summary>
    Dim installerpath As String = String.Empty
    ''' <summary>
    ''' Name looked up in the uninstall registry once the installer exits, to confirm that the
    ''' install worked.
    ''' </summary>
    Dim workingon As String = String.Empty

    ''' <summary>
    ''' Set once when the form is shown, and cleared as soon as a Java download is queued so Java is
    ''' not downloaded twice.
    ''' </summary>
    Dim javaneedsanupdate As Boolean

    '################### SETUP ROUTINE
    Private Sub Form1_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        ' Only one download is started here; VLC goes first, and Java follows from the worker
        ' completion handler once VLC is confirmed.
        Try
            javaneedsanupdate = JavaNeedsUpdate() 'find out if the current java needs to be upgreded

            'setup the file handlers
            Registerfile(".etp", "easytranscript Transkript", IO.Path.Combine(Application.StartupPath, "easytranscript.exe"), IO.Path.Combine(Application.StartupPath, "easytranscript.ico"))
            ' Both extensions point to the same executable and icon in the application's startup
            ' folder.
            Registerfile(".etm", "easytranscript Projekt", IO.Path.Combine(Application.StartupPath, "easytranscript.exe"), IO.Path.Combine(Application.StartupPath, "easytranscript.ico"))

            ' Answering No skips all downloads and closes the application right away.
            If MessageBox.Show("Do you want to continue with the installation of the required software?", "prerequisites", MessageBoxButtons.YesNo) = DialogResult.Yes Then
                'download
                If Not IsInstalled("VLC") Then
                    ListBox1.Items.Add("VLC is required. Downloading...")

                    ' IntPtr.Size is 8 in a 64-bit process, so that process fetches "VLC64.exe"
                    ' and a 32-bit one fetches "VLC32.exe"; the file is saved to the Internet
                    ' cache folder.
                    web.DownloadFileAsync(New Uri("https://www.vendor.example/easydownloads/installer/VLC" & IIf(IntPtr.Size = 8, "64", "32") & ".exe"), IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.InternetCache), "VLCInstaller.exe"))
                    installerpath = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.InternetCache), "VLCInstaller.exe")
                    workingon = "VLC"
                ElseIf Not IsInstalled("Java") Or javaneedsanupdate Then
                    javaneedsanupdate = False
                    ListBox1.Items.Add("Java is required. Downloading...")

                    web.DownloadFileAsync(New Uri("https://www.vendor.example/easydownloads/installer/Java" & IIf(IntPtr.Size = 8, "64", "32") & ".exe"), IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.InternetCache), "JavaInstaller.exe"))
                    installerpath = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.InternetCache), "JavaInstaller.exe")
                    workingon = "Java"
                Else
                    ' Nothing is missing, so the chain ends here with a success message.
                    ProgressBar1.Hide()
                    Label1.Hide()

                    ListBox1.Items.Add("Check successful!")

                    MessageBox.Show(My.Resources.success, "Success", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End
                End If
            Else
                MessageBox.Show("easytranscript installation complete!", "Success", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Application.Exit()
            End If
        Catch ex As Exception
            ' Each IIf adds a line only for a component that is still missing, so the user sees,
            ' for example, "- Java" alone when VLC is present.
            MessageBox.Show(My.Resources.error_no_connection & vbNewLine & IIf(IsInstalled("VLC"), String.Empty, "- VLC") & vbNewLine & IIf(IsInstalled("Java"), String.Empty, "- Java"), "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End
        End Try
    End Sub

    Private Sub web_DownloadProgressChanged(ByVal sender As Object, ByVal e As System.Net.DownloadProgressChangedEventArgs) Handles web.DownloadProgressChanged
        ' ProgressPercentage runs from 0 to 100, which matches the progress bar's default range.
        ProgressBar1.Value = e.ProgressPercentage
        Label1.Text = e.ProgressPercentage & " %"
    End Sub

    Private Sub web_DownloadFileCompleted(ByVal sender As Object, ByVal e As ComponentModel.AsyncCompletedEventArgs) Handles web.DownloadFileCompleted
        Try
            ' Rethrowing a failed download sends it to the same error path as any other exception.
            If e.Error IsNot Nothing Then Throw e.Error
            ' Marquee style is used because the installer's running time is unknown.
            ProgressBar1.Style = ProgressBarStyle.Marquee
            Label1.Hide()
            ListBox1.Items.Add("Download successful. Please follow the steps described in the installer...")
            installer = Process.Start(installerpath)
            ' The worker's DoWork waits for the installer to exit; RunWorkerCompleted then
            ' continues the chain.
            waiter.RunWorkerAsync()
        Catch ex As Exception
            ProgressBar1.Hide()
            Label1.Hide()

            MessageBox.Show(My.Resources.error_no_connection & vbNewLine & IIf(IsInstalled("VLC"), String.Empty, "- VLC") & vbNewLine & IIf(IsInstalled("Java"), String.Empty, "- Java"), "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End
        End Try
    End Sub

    Private Function IsInstalled(ByVal ProgramName As String) As Boolean
        ' Without this guard an empty name would match every DisplayName, because any string
        ' contains "".
        If ProgramName = "" Then Return False
        Dim value As Object
        ' Case-insensitive substring match on each uninstall entry's DisplayName; for example "VLC
        ' media player" matches "VLC".
        For Each keyName As String In My.Computer.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall").GetSubKeyNames
            value = My.Computer.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & keyName).GetValue("DisplayName")
            If value IsNot Nothing AndAlso value.ToString.ToLower.Contains(ProgramName.ToLower) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns True when any uninstall entry whose DisplayName contains "java" has a DisplayVersion
    ''' starting with "5"; entries without a version are skipped.
    ''' </summary>
    Private Function JavaNeedsUpdate() As Boolean
        Dim value As Object
        Try
            For Each keyName As String In My.Computer.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall").GetSubKeyNames
                value = My.Computer.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & keyName).GetValue("DisplayName")
                If value IsNot Nothing AndAlso value.ToString.ToLower.Contains("java") Then
                    value = My.Computer.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & keyName).GetValue("DisplayVersion")
                    If value IsNot Nothing AndAlso value.ToString.StartsWith("5") Then Return True
                End If
            Next
            Return False
        Catch
            ' If reading the registry fails, the user is warned and no update is assumed.
            MessageBox.Show(My.Resources.warning_java, "Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End Try
    End Function

    '#################### END SETUP ROUTINE

    Private Sub waiter_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs) Handles waiter.DoWork
        ' Blocks only the worker thread until the installer process ends.
        installer.WaitForExit()
    End Sub

    '############## FINAL JAVA ROUTINE
    Private Sub waiter_RunWorkerCompleted(ByVal sender As Object, ByVal e As ComponentModel.RunWorkerCompletedEventArgs) Handles waiter.RunWorkerCompleted
        Try
            ' The component that was just installed must now appear in the uninstall registry;
            ' otherwise the application ends with an error.
            If Not IsInstalled(workingon) Then
                ProgressBar1.Hide()
                MessageBox.Show(My.Resources.error_installation_failed, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End
            End If

            ' After VLC this queues Java if it is needed. After Java the flag is already cleared
            ' and Java is present, so control falls through to success.
            If Not IsInstalled("Java") Or javaneedsanupdate Then
                javaneedsanupdate = False
                ProgressBar1.Style = ProgressBarStyle.Blocks
                Label1.Show()
                ListBox1.Items.Add("Java is required. Downloading...")

                ' The path is set before the download starts, so the completion handler launches
                ' the right installer.
                installerpath = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.InternetCache), "JavaInstaller.exe")
                workingon = "Java"
                web.DownloadFileAsync(New Uri("https://www.vendor.example/easydownloads/installer/Java" & IIf(IntPtr.Size = 8, "64", "32") & ".exe"), IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.InternetCache), "JavaInstaller.exe"))
                ' Returning keeps the form open; the download completion handler resumes the
                ' chain.
                Return
            End If

            ProgressBar1.Hide()
            Label1.Hide()

            ListBox1.Items.Add("Successful!")

            MessageBox.Show(My.Resources.success, "Success", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End
        Catch ex As Exception
            ProgressBar1.Hide()
            Label1.Hide()

            MessageBox.Show(My.Resources.error_no_connection & vbNewLine & IIf(IsInstalled("VLC"), String.Empty, "- VLC") & vbNewLine & IIf(IsInstalled("Java"), String.Empty, "- Java"), "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End
        End Try
    End Sub
    '########################### FINAL JAVA ROUTINE

#Region "Function für Registrierung der Dateitypen"
    ''' <summary>
    ''' Writes the extension key under HKEY_CLASSES_ROOT, with the type name as its default value,
    ''' then a ShellNew entry, then a key named after the type name holding the open command and the
    ''' icon. Returns False if any registry write throws.
    ''' </summary>
    Private Function Registerfile(ByVal endung As String, ByVal namedesdateityps As String, ByVal pfadzuprogramm As String, ByVal pfadzuicon As String) As Boolean
        Try
            Dim newKey As Microsoft.Win32.RegistryKey
            Dim newKey2 As Microsoft.Win32.RegistryKey
            Dim Newkey3 As Microsoft.Win32.RegistryKey
            Dim Newkey4 As Microsoft.Win32.RegistryKey
            Dim Newkey5 As Microsoft.Win32.RegistryKey
            ' With a Nullfile value under ShellNew, Explorer's "New" menu can create an empty file
            ' of this type.
            Dim sShellNew As String = endung & "\" & "ShellNew"

            newKey = My.Computer.Registry.ClassesRoot.CreateSubKey(endung)
            newKey.SetValue("", namedesdateityps)
            newKey.SetValue("Content Type", "text/plain")
            newKey.SetValue("PerceivedType", "text")
            newKey.Close()
            newKey2 = My.Computer.Registry.ClassesRoot.CreateSubKey(sShellNew)
            newKey2.SetValue("Nullfile", "")
            newKey2.Close()

            Dim Schlüssel1 As String = namedesdateityps
            Dim Schlüssel2 As String = namedesdateityps & "\" & "shell\open\command"
            Dim Schlüssel3 As String = namedesdateityps & "\" & "DefaultIcon"

            Dim Wert1 As String = namedesdateityps
            ' For example, a program path of C:\App\easytranscript.exe gives
            ' "C:\App\easytranscript.exe" "%1". The quotes keep paths with spaces intact.
            Dim Wert2 As String = ControlChars.Quote & pfadzuprogramm & ControlChars.Quote & " " & ControlChars.Quote & "%1" & ControlChars.Quote
            Dim Wert3 As String = ControlChars.Quote & pfadzuicon & ControlChars.Quote

            ' The extension's default value and this key share the same string, which is how the
            ' extension is tied to its command and icon.
            Newkey3 = My.Computer.Registry.ClassesRoot.CreateSubKey(Schlüssel1)
            Newkey3.SetValue("", Wert1)
            Newkey3.Close()
            Newkey4 = My.Computer.Registry.ClassesRoot.CreateSubKey(Schlüssel2)
            Newkey4.SetValue("", Wert2)
            Newkey4.Close()
            Newkey5 = My.Computer.Registry.ClassesRoot.CreateSubKey(Schlüssel3)
            Newkey5.SetValue("", Wert3)
            Newkey5.Close()
            Return True
        Catch e As Exception
            Return False
        End Try
    End Function
#End Region
End Class
