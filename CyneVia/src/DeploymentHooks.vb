' Handles install and uninstall housekeeping: it appends events to a deployment log in the local
' profile, and it manages Windows shell integration by copying files into a per-version folder and
' running PowerShell scripts. Registration is skipped for test builds, when RegisterShell is off,
' or when the registry already records the same executable and provider path and that provider DLL
' exists. Uninstall only unregisters when the recorded ExecutablePath matches this install's
' stable executable. EnsureBlockLibrary and EnsureShellRegistration catch their failures and log
' them, but BeforeUninstall lets script failures propagate.
Imports System.IO
Imports Velopack.Locators
Imports Microsoft.Win32

Friend Module DeploymentHooks

    Public Sub EnsureBlockLibrary()
        ' Any exception from library setup is only written to the audit log and does not reach the
        ' caller.
        Try
            BundledBlockLibrary.EnsureLibrary(AppContext.BaseDirectory, DeploymentSettings.LocalProfile)
        Catch ex As Exception
            Audit("block library initialization failed: " & ex.Message)
        End Try
    End Sub

    Public Sub AfterInstall()
        Audit("installed")
        EnsureShellRegistration()
    End Sub

    Public Sub BeforeUninstall()
        Audit("uninstalling (user data retained)")
        If Not DeploymentSettings.Current.TestBuild AndAlso DeploymentSettings.Current.RegisterShell Then
            ' If the key or value is missing, TryCast yields Nothing and the comparison is false,
            ' so nothing is unregistered when no registration is recorded.
            Using key = Registry.CurrentUser.OpenSubKey("Software\CyneVia\ShellIntegration")
                If Not String.Equals(TryCast(key?.GetValue("ExecutablePath"), String), StableExecutable(), StringComparison.OrdinalIgnoreCase) Then
                    Return
                End If
            End Using
            ' A timeout or a nonzero exit from the script throws here, because this method has no
            ' handler.
            RunShellScript("Unregister-CyneViaShell.ps1", Nothing)
        End If
    End Sub

    Public Sub EnsureShellRegistration()
        If DeploymentSettings.Current.TestBuild OrElse Not DeploymentSettings.Current.RegisterShell Then Return
        Dim locator = VelopackLocator.Current
        ' The provider folder is named after the installed version, so without a known version
        ' there is nowhere to put it.
        If locator Is Nothing OrElse locator.CurrentlyInstalledVersion Is Nothing Then Return
        Try
            Dim sourceRoot = Path.Combine(AppContext.BaseDirectory, "ShellIntegration")
            ' For example, version 1.2.3 gives LocalProfile\Shell\1.2.3, which keeps each
            ' version's provider files separate.
            Dim providerRoot = Path.Combine(DeploymentSettings.LocalProfile, "Shell", locator.CurrentlyInstalledVersion.ToString())
            Dim providerComHost = Path.Combine(providerRoot, "CyneVia.ThumbnailProvider.comhost.dll")
            Using key = Registry.CurrentUser.OpenSubKey("Software\CyneVia\ShellIntegration")
                ' Paths are compared case-insensitively, and a deleted DLL forces re-registration
                ' even when the registry entries still match.
                If String.Equals(TryCast(key?.GetValue("ExecutablePath"), String), StableExecutable(), StringComparison.OrdinalIgnoreCase) AndAlso
                        String.Equals(TryCast(key?.GetValue("ThumbnailProviderComHostPath"), String), providerComHost, StringComparison.OrdinalIgnoreCase) AndAlso
                        File.Exists(providerComHost) Then
                    Return
                End If
            End Using
            ' Files keep their relative layout, and existing targets are never overwritten, so a
            ' rerun after a partial copy only fills in the missing files.
            For Each source In Directory.EnumerateFiles(sourceRoot, "*", SearchOption.AllDirectories)
                Dim target = Path.Combine(providerRoot, Path.GetRelativePath(sourceRoot, source))
                Directory.CreateDirectory(Path.GetDirectoryName(target))
                If Not File.Exists(target) Then File.Copy(source, target)
            Next
            ' The script runs only after every file is copied, so the DLL path it registers
            ' already exists.
            RunShellScript("Register-CyneViaShell.ps1", {"-ExePath", StableExecutable(), "-ThumbnailProviderComHostPath", providerComHost})
            Audit("shell registered")
        Catch ex As Exception
            Audit("shell registration failed: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Resolves one level above the base directory, e.g. C:\App\current\ gives C:\App\CyneVia.exe.
    ''' </summary>
    Private Function StableExecutable() As String
        Return Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "..", "CyneVia.exe"))
    End Function

    ''' <summary>
    ''' The extra arguments are appended after the script path, so PowerShell binds them as the
    ''' script's parameters.
    ''' </summary>
    Private Sub RunShellScript(name As String, arguments As String())
        Dim info As New System.Diagnostics.ProcessStartInfo With {
            .FileName = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.System), "WindowsPowerShell", "v1.0", "powershell.exe"),
            .UseShellExecute = False,
            .CreateNoWindow = True
        }
        For Each arg In {"-NoProfile", "-NonInteractive", "-ExecutionPolicy", "Bypass", "-File",
                         Path.Combine(AppContext.BaseDirectory, "ShellIntegration", name)}
            info.ArgumentList.Add(arg)
        Next
        If arguments IsNot Nothing Then
            For Each arg In arguments
                info.ArgumentList.Add(arg)
            Next
        End If
        ' Each argument is wrapped in quotes with inner quotes escaped, so a"b becomes "a\"b".
        info.Arguments = String.Join(" ", info.ArgumentList.Select(Function(a) """" & a.Replace("""", "\""") & """")) ' Mono's Process.Start reads only Arguments.
        Using process = System.Diagnostics.Process.Start(info)
            ' The timeout is 20000 ms, or 20 seconds; a script still running after that counts as
            ' a failure.
            If Not process.WaitForExit(20000) Then Throw New TimeoutException("Shell registration timed out.")
            If process.ExitCode <> 0 Then Throw New InvalidOperationException("Shell registration failed.")
        End Using
    End Sub

    ''' <summary>
    ''' Every error is swallowed so that logging can never break a hook, and each line starts with a
    ''' round-trip ISO 8601 timestamp.
    ''' </summary>
    Private Sub Audit(message As String)
        Try
            Directory.CreateDirectory(DeploymentSettings.LocalProfile)
            File.AppendAllText(Path.Combine(DeploymentSettings.LocalProfile, "deployment.log"),
                               DateTimeOffset.Now.ToString("O") & " " & message & Environment.NewLine)
        Catch
        End Try
    End Sub

End Module
