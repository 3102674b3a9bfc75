Imports System.IO
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports Velopack
Imports Velopack.Locators
Imports Velopack.Logging
Imports Velopack.Sources
Imports RalveLin.UserInterface

''' <summary>
''' Checks, downloads and applies updates through Velopack. The feed and its public key come from
''' deployment.json (DeploymentSettings.UpdateFeed/UpdatePublicKey); the feed's release list must
''' carry a valid signature of that key, and packages are checked again by CanonicalUpdateManager.
''' A downloaded update is applied only after every window has closed (Program.Main).
''' </summary>
Friend Class UpdateService

    ''' <summary>
    ''' The update waiting for the program to end: set by RequestApplyAfterClose, withdrawn by
    ''' CancelApply, applied by ApplyAfterAllFormsClosed.
    ''' </summary>
    Private Shared pendingManager As UpdateManager
    Private Shared pendingTarget As VelopackAsset

    Private ReadOnly manager As CanonicalUpdateManager
    Private ReadOnly context As SynchronizationContext = SynchronizationContext.Current
    Private downloadCancellation As CancellationTokenSource
    Private target As UpdateInfo
    Private downloaded As Boolean

    ''' <summary>Raised on the creating thread whenever Status, Progress or CanApply change.</summary>
    Public Event Changed As Action

    Public ReadOnly Property Version As String
    Public ReadOnly Property Status As String
    Public ReadOnly Property Progress As Integer
    Public ReadOnly Property ReleaseNotes As String
    Public ReadOnly Property IsBusy As Boolean
    Public ReadOnly Property AvailableVersion As String

    Public ReadOnly Property CanApply As Boolean
        Get
            Return downloaded AndAlso target IsNot Nothing AndAlso Not IsBusy
        End Get
    End Property

    ''' <summary>
    ''' source overrides the configured feed (an URL or a folder; the installer test passes one);
    ''' Nothing takes DeploymentSettings.UpdateFeed.
    ''' </summary>
    Public Sub New(source As String)
        Dim settings = DeploymentSettings.Current
        Dim feed = If(String.IsNullOrWhiteSpace(source), settings.UpdateFeed, source)
        Dim installed = If(VelopackLocator.IsCurrentSet, VelopackLocator.Current.CurrentlyInstalledVersion, Nothing)
        _Version = If(installed?.ToString(), GetType(UpdateService).Assembly.GetName().Version.ToString())
        If String.IsNullOrWhiteSpace(feed) OrElse String.IsNullOrWhiteSpace(settings.UpdatePublicKey) Then
            _Status = DialogText.Get("更新の配信元が設定されていません。")
            Return
        End If
        manager = New CanonicalUpdateManager(New SignedFeedSource(feed.Trim(), settings.UpdatePublicKey.Trim()))
        _Status = If(installed Is Nothing, DialogText.Get("インストール版ではないため更新できません。"), DialogText.Get("更新を確認できます。"))
    End Sub

    ''' <summary>
    ''' Looks for a newer full release and downloads it. Failures end in Status, not in an
    ''' exception, so the automatic check never interrupts the user.
    ''' </summary>
    Public Async Function CheckAndDownloadAsync() As Task
        If IsBusy OrElse manager Is Nothing OrElse Not manager.IsInstalled Then Return
        downloadCancellation = New CancellationTokenSource()
        _IsBusy = True
        _Progress = 0
        SetStatus(DialogText.Get("更新を確認しています…"))
        Try
            Dim found = Await manager.CheckForUpdatesAsync()
            If found Is Nothing Then
                target = Nothing
                downloaded = False
                _AvailableVersion = Nothing
                _ReleaseNotes = Nothing
                SetStatus(DialogText.Get("最新のバージョンです。"))
                Return
            End If
            target = found
            downloaded = False
            _AvailableVersion = found.TargetFullRelease.Version.ToString()
            _ReleaseNotes = found.TargetFullRelease.NotesMarkdown
            SetStatus(DialogText.Get("更新をダウンロードしています…"))
            Await manager.DownloadUpdatesAsync(found,
                                               Sub(percent)
                                                   _Progress = percent
                                                   RaiseChanged()
                                               End Sub,
                                               downloadCancellation.Token)
            downloaded = True
            _Progress = 100
            SetStatus(DialogText.Get("更新の準備ができました。CyneViaの終了後に適用します。"))
        Catch ex As OperationCanceledException
            SetStatus(DialogText.Get("更新のダウンロードを中止しました。"))
        Catch ex As Exception
            downloaded = False
            SetStatus(DialogText.Get("更新を確認できませんでした。") & " " & ex.Message)
        Finally
            _IsBusy = False
            RaiseChanged()
        End Try
    End Function

    Public Sub CancelDownload()
        downloadCancellation?.Cancel()
    End Sub

    ''' <summary>
    ''' Marks the downloaded update to be applied when the last window has closed.
    ''' </summary>
    Public Sub RequestApplyAfterClose()
        If Not CanApply Then Throw New InvalidOperationException(DialogText.Get("適用できる更新がありません。"))
        pendingManager = manager
        pendingTarget = target.TargetFullRelease
    End Sub

    Public Shared Sub CancelApply()
        pendingManager = Nothing
        pendingTarget = Nothing
    End Sub

    ''' <summary>
    ''' Applies a pending update once the message loop has ended. The exclusive lease fails while
    ''' another CyneVia window holds its application lease; no other CyneVia process may run.
    ''' </summary>
    Public Shared Sub ApplyAfterAllFormsClosed()
        If pendingManager Is Nothing OrElse pendingTarget Is Nothing Then Return
        Dim updateManager = pendingManager
        Dim asset = pendingTarget
        CancelApply()
        Using UpdateSafety.AcquireExclusiveUpdateLease()
            UpdateSafety.EnsureNoOtherProcesses()
            updateManager.WaitExitThenApplyUpdates(asset, False, True, Array.Empty(Of String)())
        End Using
    End Sub

    ''' <summary>
    ''' Installer test: applies the downloaded update at once and restarts with restartArgs.
    ''' </summary>
    Public Sub ApplyForInstallerTest(ParamArray restartArgs As String())
        If Not CanApply Then Throw New InvalidOperationException(Status)
        Using UpdateSafety.AcquireExclusiveUpdateLease()
            UpdateSafety.EnsureNoOtherProcesses()
            manager.WaitExitThenApplyUpdates(target.TargetFullRelease, True, True, restartArgs)
        End Using
    End Sub

    Private Sub SetStatus(text As String)
        _Status = text
        RaiseChanged()
    End Sub

    Private Sub RaiseChanged()
        If context Is Nothing OrElse SynchronizationContext.Current Is context Then
            RaiseEvent Changed()
        Else
            context.Post(Sub(state) RaiseEvent Changed(), Nothing)
        End If
    End Sub

    ''' <summary>
    ''' A feed (web address or folder) whose release list releases.&lt;channel&gt;.json is accepted
    ''' only with a valid releases.&lt;channel&gt;.json.sig beside it: the base64 ECDSA P-256
    ''' signature (SHA-256, IEEE P1363) of the list's bytes, checked with the configured public key
    ''' (base64 SubjectPublicKeyInfo). Packages are downloaded by Velopack's own sources.
    ''' </summary>
    Private Class SignedFeedSource
        Implements IUpdateSource

        Private ReadOnly feed As String
        Private ReadOnly publicKey As String
        Private ReadOnly inner As IUpdateSource

        Public Sub New(feed As String, publicKey As String)
            Me.feed = feed
            Me.publicKey = publicKey
            inner = If(IsWeb(feed), CType(New SimpleWebSource(feed, Nothing, 30), IUpdateSource), New SimpleFileSource(New DirectoryInfo(feed)))
        End Sub

        Private Shared Function IsWeb(feed As String) As Boolean
            Return feed.StartsWith("http://", StringComparison.OrdinalIgnoreCase) OrElse feed.StartsWith("https://", StringComparison.OrdinalIgnoreCase)
        End Function

        Public Async Function GetReleaseFeed(logger As IVelopackLogger, appId As String, channel As String, Optional stagingId As Guid? = Nothing, Optional latestLocalRelease As VelopackAsset = Nothing) As Task(Of VelopackAssetFeed) Implements IUpdateSource.GetReleaseFeed
            Dim name = "releases." & channel & ".json"
            Dim list = Await ReadAsync(name)
            Dim signature = Convert.FromBase64String(Encoding.ASCII.GetString(Await ReadAsync(name & ".sig")).Trim())
            Using key = ECDsa.Create()
                Dim bytesRead As Integer
                key.ImportSubjectPublicKeyInfo(Convert.FromBase64String(publicKey), bytesRead)
                If Not key.VerifyData(list, signature, HashAlgorithmName.SHA256) Then
                    Throw New CryptographicException(DialogText.Get("更新情報の署名を確認できません。"))
                End If
            End Using
            Return VelopackAssetFeed.FromJson(Encoding.UTF8.GetString(list))
        End Function

        Public Function DownloadReleaseEntry(logger As IVelopackLogger, releaseEntry As VelopackAsset, localFile As String, progress As Action(Of Integer), Optional cancelToken As CancellationToken = Nothing) As Task Implements IUpdateSource.DownloadReleaseEntry
            Return inner.DownloadReleaseEntry(logger, releaseEntry, localFile, progress, cancelToken)
        End Function

        Private Async Function ReadAsync(name As String) As Task(Of Byte())
            If Not IsWeb(feed) Then Return File.ReadAllBytes(Path.Combine(feed, name))
            Using client As New HttpClient() With {.Timeout = TimeSpan.FromSeconds(30)}
                Return Await client.GetByteArrayAsync(feed.TrimEnd("/"c) & "/" & name)
            End Using
        End Function
    End Class

End Class
