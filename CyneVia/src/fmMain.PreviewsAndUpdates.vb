' Produces cached preview images for recent documents and the block manager, runs the timer-driven
' auto-save, and starts the update service. Previews are built on the thread pool. A cache file is
' reused only when it is at least as new as its source, and otherwise it is regenerated. Auto-save
' shares the autoSaveRunning flag, autoSaveShuttingDown and the timer with the rest of the form.
' It takes the snapshot on the UI thread and hands only the file write to a background task.
Imports System.Runtime.CompilerServices
Imports Krypton.Ribbon
Imports System.Threading
Imports System.IO
Imports Velopack
Imports CyneVia.Automation
Imports CyneVia.Ifc
Imports RalveLin.GeoObject
Partial Public Class fmMain
    Inherits Krypton.Toolkit.KryptonForm
    Implements RalveLin.IHoleEditorHost
    Implements RalveLin.UserInterface.ICommandHandler

    ''' <summary>
    ''' Runs on the thread pool. It regenerates the cache when the cache is missing or older than
    ''' the source file, for example a source written at 10:05 with a cache from 10:00. It returns
    ''' Nothing when generation fails.
    ''' </summary>
    Private Async Function LoadRecentDocumentPreviewAsync(fileName As String, cancellationToken As CancellationToken) As Task(Of Image)
        Return Await Task.Run(Function()
                                  cancellationToken.ThrowIfCancellationRequested()
                                  Dim cacheFileName = GetRecentPreviewCacheFileName(fileName)
                                  Dim sourceLastWriteUtc = File.GetLastWriteTimeUtc(fileName)
                                  If Not File.Exists(cacheFileName) OrElse File.GetLastWriteTimeUtc(cacheFileName) < sourceLastWriteUtc Then
                                      If Not GenerateRecentPreview(fileName, cacheFileName, cancellationToken) Then
                                          Return Nothing
                                      End If
                                  End If

                                  cancellationToken.ThrowIfCancellationRequested()
                                  Return LoadUnlockedImage(cacheFileName)
                              End Function, cancellationToken)
    End Function

    ''' <summary>
    ''' The result array lines up with fileNames index by index. Blank or missing entries stay
    ''' Nothing.
    ''' </summary>
    Private Async Function LoadBlockManagerPreviewsAsync(fileNames As String(), cancellationToken As CancellationToken) As Task(Of Image())
        If fileNames Is Nothing OrElse fileNames.Length = 0 Then Return Array.Empty(Of Image)()
        Return Await Task.Run(Function()
                                  cancellationToken.ThrowIfCancellationRequested()
                                  Dim images(fileNames.Length - 1) As Image
                                  Dim pendingFiles As New List(Of String)
                                  Dim pendingCaches As New List(Of String)
                                  ' These three parallel lists keep each stale file's original
                                  ' position, so a generated preview returns to its own slot.
                                  Dim pendingIndexes As New List(Of Integer)

                                  For i = 0 To fileNames.Length - 1
                                      cancellationToken.ThrowIfCancellationRequested()
                                      Dim fileName = fileNames(i)
                                      If String.IsNullOrWhiteSpace(fileName) OrElse Not File.Exists(fileName) Then Continue For
                                      Dim cacheFileName = GetRecentPreviewCacheFileName(fileName)
                                      Dim sourceLastWriteUtc = File.GetLastWriteTimeUtc(fileName)
                                      If File.Exists(cacheFileName) AndAlso File.GetLastWriteTimeUtc(cacheFileName) >= sourceLastWriteUtc Then
                                          images(i) = LoadUnlockedImage(cacheFileName)
                                      Else
                                          pendingFiles.Add(fileName)
                                          pendingCaches.Add(cacheFileName)
                                          pendingIndexes.Add(i)
                                      End If
                                  Next

                                  If pendingFiles.Count > 0 Then
                                      ' One batch call regenerates every stale preview. Afterwards
                                      ' only caches that now exist are loaded. For fileNames a, b,
                                      ' c with only b stale, pendingIndexes holds 1 and images(1)
                                      ' is filled here.
                                      GenerateRecentPreviewBatch(pendingFiles.ToArray(), pendingCaches.ToArray(), cancellationToken)
                                      For i = 0 To pendingFiles.Count - 1
                                          cancellationToken.ThrowIfCancellationRequested()
                                          Dim cacheFileName = pendingCaches(i)
                                          If File.Exists(cacheFileName) Then images(pendingIndexes(i)) = LoadUnlockedImage(cacheFileName)
                                      Next
                                  End If

                                  Return images
                              End Function, cancellationToken)
    End Function

    ''' <summary>
    ''' The timer is stopped first so ticks cannot pile up while the async work runs. Every exit
    ''' path re-arms it, either with the retry delay or with 0.
    ''' </summary>
    Private Async Sub OnAutoSaveTimerTick(sender As Object, e As EventArgs)
        If autoSaveTimer IsNot Nothing Then autoSaveTimer.Stop()
        If autoSaveShuttingDown OrElse Not IsAutoSaveEnabled() Then Return
        Dim project As RalveLin.Project = If(myFrame Is Nothing, Nothing, myFrame.Project)
        If Not ShouldCreateAutoSave(project) Then
            ArmAutoSaveTimer(0)
            Return
        End If
        If Not CanStartAutoSave() Then
            ArmAutoSaveTimer(AutoSaveRetryDelayMilliseconds)
            Return
        End If
        ' Sets the flag to 1 only if it was 0. If another run already holds it, this tick backs
        ' off and retries after the delay.
        If Interlocked.CompareExchange(autoSaveRunning, 1, 0) <> 0 Then
            ArmAutoSaveTimer(AutoSaveRetryDelayMilliseconds)
            Return
        End If

        Dim autoSaveProgressStarted = False
        ' Tells the Finally block that a retry delay is already armed, so it does not replace it
        ' with ArmAutoSaveTimer(0).
        Dim autoSaveRetryArmed = False
        Try
            Dim snapshot As Byte()
            Dim autoSaveFolder As String
            Dim fileName As String
            Dim snapshotTime As DateTime
            autoSaveProgressStarted = TryBeginAutoSaveProgress()
            If Not autoSaveProgressStarted Then
                ArmAutoSaveTimer(AutoSaveRetryDelayMilliseconds)
                autoSaveRetryArmed = True
                Return
            End If

            ' 3D ビューのレンダリングは MainView で行われ WGL コンテキストは
            ' メイン UI スレッドに紐づいている。そのため初期スナップショット
            ' 取得をワーカースレッドに持っていくと Undo.Save 内で Paint イベント
            ' から 3D ビュー描画が走り、別スレッドから WGL を呼んで GL Error
            ' (1282) と Undo スタックの破損を引き起こす。スナップショット
            ' 取得とその結果を参照する経路のみメインスレッド上で実行し、
            ' 自動保存データの生成と書き込みのみをバックグラウンドに送る。
            Await Task.Yield()
            ' The project is read and checked again after the yield, because the frame's project
            ' may have changed in the meantime.
            Dim project1 As RalveLin.Project = myFrame.Project
            If ShouldCreateAutoSave(project1) Then
                fileName = project1.FileName
                autoSaveFolder = GetAutoSaveFolder()
                snapshotTime = DateTime.Now
                ' The revision is captured on the UI thread together with the snapshot. It is
                ' passed to RecordCompletedAutoSave only after the write finishes.
                Dim snapshotRevision = autoSaveChangeRevision
                snapshot = project1.CreateBackupSnapshot()
                ReportAutoSaveProgress(5)

                ' Only the write runs on the pool, reporting progress through the passed callback.
                ' The snapshot bytes were already produced on the UI thread.
                Await Task.Run(Sub() WriteAutoSaveSnapshot(snapshot, autoSaveFolder, fileName, snapshotTime, AddressOf ReportAutoSaveProgress))

                RecordCompletedAutoSave(project1, snapshotRevision)
            End If
        Catch ex As Exception
            ' Failures are logged and swallowed. In an Async Sub an escaping exception would
            ' otherwise reach the UI context.
            Trace.WriteLine("[IxviTo AutoSave] 自動保存に失敗しました: " & ex.ToString())
        Finally
            If autoSaveProgressStarted Then EndAutoSaveProgress()
            Interlocked.Exchange(autoSaveRunning, 0)
            ' Re-arming is skipped during shutdown and when a retry was already armed.
            If Not autoSaveShuttingDown AndAlso Not autoSaveRetryArmed Then ArmAutoSaveTimer(0)
        End Try
    End Sub

    ''' <summary>
    ''' Async Sub, so callers cannot await it. All errors are handled inside.
    ''' </summary>
    Private Async Sub InitializeUpdates()
        Try
            updater = New UpdateService(Nothing)
            AddHandler updater.Changed, AddressOf UpdateStatusChanged
            ' Called once directly so the status is shown before any check or download.
            UpdateStatusChanged()
            If DeploymentSettings.Current.AutomaticDownload Then
                ' The 20-second wait can be cancelled through updateLifetime. The resulting
                ' OperationCanceledException is caught silently.
                Await Task.Delay(TimeSpan.FromSeconds(20), updateLifetime.Token)
                ' The form may have been closed during the wait, in which case no download starts.
                If IsDisposed Then Return
                Await updater.CheckAndDownloadAsync()
            End If
        Catch ex As OperationCanceledException
        Catch ex As Exception
            Trace.WriteLine("Update initialization: " & ex.Message)
        End Try
    End Sub
End Class
