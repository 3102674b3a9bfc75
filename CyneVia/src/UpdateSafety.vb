' Keeps application instances and the updater apart for one installation, using a lock file and
' process scans. Running instances hold shared read leases on running.lock in a per-install gate
' folder, while the updater needs an exclusive lease, so each open fails while the other side
' holds the file. The scans refuse startup while this install's Update process runs, and refuse
' updating while app or worker processes from this folder run.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports RalveLin.UserInterface
Imports Velopack.Locators

Friend Module UpdateSafety

    ''' <summary>
    ''' Takes the first 24 hex digits of the SHA-256 of the upper-cased base directory, so paths
    ''' that differ only in letter case share one gate folder.
    ''' </summary>
    Private ReadOnly installationKey As String =
        BitConverter.ToString(SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes(AppContext.BaseDirectory.ToUpperInvariant()))).Replace("-", "").
        Substring(0, 24)
    Private ReadOnly gateFolder As String =
        Path.Combine(DeploymentSettings.LocalProfile,
                     "Updates",
                     installationKey)

    Public Function AcquireApplicationLease() As FileStream

        Directory.CreateDirectory(gateFolder)
        ' The caller owns the returned stream and holds the lease until it disposes it;
        ' FileShare.Read lets many instances open the file together but blocks any writer.
        Dim result As New FileStream(Path.Combine(gateFolder,
                                             "running.lock"),
                                FileMode.OpenOrCreate,
                                FileAccess.Read,
                                FileShare.Read)

        Return result

    End Function

    Public Function AcquireExclusiveUpdateLease() As FileStream

        Directory.CreateDirectory(gateFolder)
        ' FileShare.None makes this open throw an IOException while any application lease is held,
        ' and it blocks new application leases until this stream is disposed.
        Dim result As New FileStream(Path.Combine(gateFolder,
                                             "running.lock"),
                                FileMode.OpenOrCreate,
                                FileAccess.ReadWrite,
                                FileShare.None)

        Return result

    End Function

    Public Function CanStartApplication() As Boolean

        ' An Update process counts when its executable lies under the parent of the base directory
        ' or equals Velopack's Update.exe path, if the locator reports one.
        Return Not HasRelatedProcess(
            name:="Update",
            root:=Path.GetFullPath(Path.Combine(AppContext.BaseDirectory,
                                                "..")),
            additionalExecutable:=VelopackLocator.Current?.UpdateExePath)

    End Function

    Public Sub EnsureNoOtherProcesses()

        For Each name In {"CyneVia",
                          "IxviToKernelWorker",
                          "CyneVia.ThumbnailWorker"}
            If HasRelatedProcess(name, AppContext.BaseDirectory) Then
                Throw New InvalidOperationException(DialogText.Get("別のCyneVia画面、計算処理、またはサムネイル処理が動作しています。終了してから更新してください。"))
            End If
        Next

    End Sub

    Friend Function IsRelatedExecutable(fileName As String,
                                        root As String,
                                        Optional additionalExecutable As String = Nothing) As Boolean

        ' The trailing separator stops prefix matches on sibling folders: root C:\App becomes
        ' C:\App\, so C:\AppOld\x.exe is not related.
        Dim applicationRoot =
            Path.GetFullPath(root).TrimEnd(Path.DirectorySeparatorChar) +
            Path.DirectorySeparatorChar
        Dim executable = Path.GetFullPath(fileName)
        Return executable.StartsWith(applicationRoot,
                                     StringComparison.OrdinalIgnoreCase) OrElse
            (Not String.IsNullOrWhiteSpace(additionalExecutable) AndAlso
             executable.Equals(Path.GetFullPath(additionalExecutable),
                               StringComparison.OrdinalIgnoreCase))

    End Function

    Private Function HasRelatedProcess(name As String,
                                       root As String,
                                       Optional additionalExecutable As String = Nothing) As Boolean

        For Each candidate In Process.GetProcessesByName(name)
            Using candidate
                ' The current process shares the CyneVia name and must not count against itself.
                If candidate.Id = Process.GetCurrentProcess().Id Then
                    Continue For
                End If

                ' An InvalidOperationException, such as from a process that exits mid-check, skips
                ' the candidate; any other failure to read its module counts as related.
                Try
                    If candidate.HasExited Then
                        Continue For
                    End If

                    If IsRelatedExecutable(candidate.MainModule.
                                               FileName,
                                           root,
                                           additionalExecutable) Then
                        Return True
                    End If
                Catch exception As InvalidOperationException
                Catch exception As Exception
                    Return True
                End Try
            End Using
        Next

        Return False

    End Function

End Module
