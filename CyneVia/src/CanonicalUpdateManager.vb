' Extends Velopack's UpdateManager so that updates arrive only as full packages whose size and
' SHA256 are checked against the release feed. The constructor option and the delta-strategy
' override both rule out delta chains. DownloadUpdatesAsync validates the target's metadata and
' sets aside a cached package that fails verification. It then lets the base class download and
' verifies the file again under the update lock before returning. PackageMatchesAsync is Friend
' Shared, so it works without an instance.
Imports Microsoft.VisualBasic
Imports System.IO
Imports System.Security.Cryptography
Imports System.Threading
Imports System.Threading.Tasks
Imports Velopack
Imports Velopack.Locators
Imports Velopack.Sources
Imports RalveLin.UserInterface

Friend Class CanonicalUpdateManager
    Inherits UpdateManager

    Public Sub New(ByVal source As IUpdateSource,
            Optional ByVal locator As IVelopackLocator = Nothing)
        ' 差分更新は常に無効化し、SHA256照合済みのfull pkgだけを受け入れる。
        MyBase.New(source, New UpdateOptions() With {
            .MaximumDeltasBeforeFallback = 0}, locator)
    End Sub

    ''' <summary>
    ''' Ignores the feed and the local release, and always returns the latest remote full package
    ''' with no deltas and no downgrade flag.
    ''' </summary>
    Protected Overrides Function CreateDeltaUpdateStrategy(
        ByVal feed As VelopackAsset(),
        ByVal latestLocalFull As VelopackAsset,
        ByVal latestRemoteFull As VelopackAsset) As UpdateInfo
        Return New UpdateInfo(latestRemoteFull, False, Nothing, Nothing)
    End Function

    Private Shared Sub ValidateTarget(ByVal target As VelopackAsset)
        ' Accepts only a full package with a positive size and a 64-character hex digest. The file
        ' name must end in -full.nupkg and contain no separator, colon, '..' or invalid character,
        ' because it is joined onto the packages folder.
        If target Is Nothing OrElse target.Type <> VelopackAssetType.Full OrElse
            target.Size <= 0 OrElse String.IsNullOrWhiteSpace(target.SHA256) OrElse
            target.SHA256.Length <> 64 Then
            Throw New InvalidDataException(DialogText.Get("更新パッケージの検証情報が不正です。"))
        End If
        For Each digit As Char In target.SHA256
            If Not Uri.IsHexDigit(digit) Then
                Throw New InvalidDataException(DialogText.Get("更新パッケージのSHA256が不正です。"))
            End If
        Next
        If String.IsNullOrWhiteSpace(target.FileName) OrElse
            Not target.FileName.EndsWith("-full.nupkg",
                StringComparison.OrdinalIgnoreCase) OrElse
            target.FileName.Contains("..") OrElse
            target.FileName.IndexOfAny({"/"c, "\"c, ":"c}) >= 0 OrElse
            target.FileName.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then
            Throw New InvalidDataException(DialogText.Get("更新ファイル名が不正です。"))
        End If
    End Sub

    Public Overrides Async Function DownloadUpdatesAsync(
        ByVal updates As UpdateInfo,
        Optional ByVal progress As Action(Of Integer) = Nothing,
        Optional ByVal cancelToken As CancellationToken = Nothing) As Task
        If updates Is Nothing Then
            Throw New ArgumentNullException(NameOf(updates))
        End If
        EnsureInstalled()
        ' Only TargetFullRelease is used. The base download receives a new UpdateInfo with no
        ' deltas, keeping the caller's downgrade flag.
        Dim target As VelopackAsset = updates.TargetFullRelease
        ValidateTarget(target)

        Dim packagePath As String =
            Path.Combine(Locator.PackagesDir, target.FileName)
        Dim restoredPackagePath As String = Nothing
        Using Await AcquireUpdateLock()
            cancelToken.ThrowIfCancellationRequested()
            ' A cached file is hashed only when present. One that fails is renamed to a unique
            ' .invalid name rather than deleted, so the base download starts without a bad file in
            ' the way.
            If File.Exists(packagePath) AndAlso
            Not Await PackageMatchesAsync(target, packagePath, cancelToken) Then
                ' 照合できないキャッシュは既存ファイルに重ねず退避し、取得し直す。
                restoredPackagePath =
                    $"{packagePath}.invalid-{Guid.NewGuid():N}"
                File.Move(packagePath, restoredPackagePath)
            End If
        End Using

        ' 公開済みVelopack在庫からの復元は保持し、検証は必ずロック内で再実行する。
        Await MyBase.DownloadUpdatesAsync(
            New UpdateInfo(target, updates.IsDowngrade, Nothing, Nothing),
            progress, cancelToken)

        Using Await AcquireUpdateLock()
            ' 直前と別プロセスから置換された在庫を、Apply前のロック内で最終確認する。
            If Not Await PackageMatchesAsync(target, packagePath, cancelToken) Then
                Throw New CryptographicException(
                    DialogText.Get("更新ファイルの整合性を確認できません。現在のアプリは終了せず、更新を中止しました。"))
            End If
        End Using
    End Function

    Friend Shared Async Function PackageMatchesAsync(
        ByVal target As VelopackAsset,
        ByVal packagePath As String,
        ByVal cancelToken As CancellationToken) As Task(Of Boolean)
        ' Validating here as well applies the file name and digest checks to direct callers.
        ValidateTarget(target)
        cancelToken.ThrowIfCancellationRequested()
        Using stream As New FileStream(packagePath, FileMode.Open,
            FileAccess.Read, FileShare.Read, 81920, FileOptions.Asynchronous)
            ' A size mismatch returns false without hashing. Otherwise the stream is hashed on a
            ' thread-pool task and compared case-insensitively, so lower-case feed digests match
            ' the upper-case hex produced here.
            If stream.Length <> target.Size Then
                Return False
            End If
            Dim hash As Byte() =
                Await Task.Run(Function() SHA256.Create().ComputeHash(stream), cancelToken)
            Return BitConverter.ToString(hash).Replace("-", "").Equals(
                target.SHA256, StringComparison.OrdinalIgnoreCase)
        End Using
    End Function

End Class
