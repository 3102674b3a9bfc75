' Sets up Velopack's lifecycle callbacks, then gates and starts the WinForms application, and
' applies any pending update once it exits. Run() comes first so the install, uninstall, first-run
' and restart callbacks have fired before the startup checks read restartedByUpdater.
Imports System.Runtime.InteropServices
Imports Velopack
Imports Velopack.Locators
Imports RalveLin.UserInterface

Module Program
    ''' <summary>
    ''' Set only by the first-run and restart callbacks. It lets an updater-driven launch skip the
    ''' CanStartApplication gate.
    ''' </summary>
    Private restartedByUpdater As Boolean

    <STAThread>
    Sub Main(args As String())

        ' Velopack は MS-Link（.NETフレームワーク版）に依存せず、CyneVia 単体で更新を完結します。
        VelopackApp.Build() _
            .SetAutoApplyOnStartup(False) _
            .OnFirstRun(Sub(v) restartedByUpdater = True) _
            .OnRestarted(Sub(v) restartedByUpdater = True) _
            .OnAfterInstallFastCallback(Sub(v) DeploymentHooks.AfterInstall()) _
            .OnBeforeUninstallFastCallback(Sub(v) DeploymentHooks.BeforeUninstall()) _
            .Run()

        Try
            ' A True result means the arguments were handled as a diagnostics call, so the UI is
            ' never started.
            If InstallerDiagnostics.TryRun(args) Then Return
            If Not restartedByUpdater AndAlso Not UpdateSafety.CanStartApplication() Then
                MessageBox.Show(DialogText.Get("CyneViaの更新中です。更新が完了してから起動してください。"), "CyneVia")
                Return
            End If

            ' プレビュー作成起動（--create-preview）以外の通常起動では、
            ' ブロックライブラリとWindowsシェル登録を維持する。
            Dim isPreviewStartup = args.Length > 0 AndAlso
                                   args(0).StartsWith("--create-preview", StringComparison.Ordinal)
            ' These steps run only when Velopack finds an installed version. The block path is
            ' published through AppDomain data for other code to read.
            If VelopackLocator.Current?.CurrentlyInstalledVersion IsNot Nothing Then
                AppDomain.CurrentDomain.SetData("CyneVia.BlockHome", System.IO.Path.Combine(DeploymentSettings.LocalProfile, "block"))
                If Not isPreviewStartup Then DeploymentHooks.EnsureBlockLibrary()
            End If
            If Not isPreviewStartup Then DeploymentHooks.EnsureShellRegistration()

            ' The lease is held for the whole message loop and released before the update is
            ' applied below.
            Using Lease = UpdateSafety.AcquireApplicationLease()
                My.Application.Run(args)
            End Using
            ' フォームクローズ後に自動更新を反映する。
            UpdateService.ApplyAfterAllFormsClosed()
        Catch ex As Exception
            ' An exception from the checks, the run or the update apply ends in this single
            ' warning.
            MessageBox.Show(DialogText.Get("CyneViaを起動または更新できませんでした。") &
                            Environment.NewLine & ex.Message,
                            "CyneVia", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub


End Module
