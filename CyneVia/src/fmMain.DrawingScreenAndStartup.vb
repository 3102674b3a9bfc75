' Switches the form between its file home page and its drawing screen, and opens documents either
' in this window or in a freshly started copy of the executable once a document session is active
' here. The same executable doubles as a headless preview renderer: the parent side
' (GenerateRecentPreview, GenerateRecentPreviewBatch) relaunches it with a preview flag, and the
' child side (ProcessStartupDocumentRequest, GeneratePreviewAndClose, RenderPreviewFile) opens the
' drawing, draws a saved view to an image file and reports the result through its exit code. The
' parent waits in short polls so it can honour cancellation and a timeout, and kills the child
' when either fires. documentSessionActive and currentDocumentFilePath are the shared state that
' decides whether a request is handled here or in a new process. License handling maps the current
' session to the label texts and installs the export-permission callbacks used by the project
' code.
Imports System.Threading
Imports RalveLin.GeoObject
Imports CyneVia.Automation.Server
Imports RalveLin.Controls
Imports RalveLin.Forms
Imports RalveLin.UserInterface
Imports RalveLin
Imports IxroVel
Imports Krypton.Ribbon
Imports Krypton.Toolkit

Partial Public Class fmMain
    Inherits KryptonForm

#Region "ライセンス"
    ''' <summary>
    ''' Produces one cached preview by running a child copy of this executable. Returns True when
    ''' the cache is already at least as new as the source, or when the child exits with code 0 and
    ''' the cache file exists. Returns False on a wait timeout, a failed start or any other
    ''' exception, and rethrows cancellation. A named mutex built from the cache file name keeps two
    ''' processes from generating the same cache file at once.
    ''' </summary>
    Private Shared Function GenerateRecentPreview(fileName As String, cacheFileName As String, cancellationToken As CancellationToken) As Boolean
        Try
            ' Only the file name without extension goes into the mutex name, so cache files with
            ' the same base name in different folders share one mutex.
            Dim mutexName As String = "Local\CyneVia.Preview." + System.IO.Path.GetFileNameWithoutExtension(cacheFileName)
            Using previewMutex As New Mutex(False, mutexName)
                Dim mutexAcquired As Boolean = False
                Try
                    Dim waitStopwatch As Stopwatch = Stopwatch.StartNew()
                    ' Waits in 250 ms slices so that cancellation is checked between waits. It
                    ' gives up with False after RecentPreviewTimeoutMilliseconds, before any file
                    ' is touched.
                    While True
                        cancellationToken.ThrowIfCancellationRequested()
                        Try
                            mutexAcquired = previewMutex.WaitOne(250)
                        Catch ex As AbandonedMutexException
                            mutexAcquired = True
                        End Try
                        If mutexAcquired Then Exit While
                        If waitStopwatch.ElapsedMilliseconds >= RecentPreviewTimeoutMilliseconds Then Return False
                    End While
                    ' The check runs only after the mutex is held, so a cache written meanwhile by
                    ' another holder is reused. Example: a source written at 10:00 and a cache
                    ' written at 10:05 return True without starting a child.
                    If System.IO.File.Exists(cacheFileName) AndAlso
                       System.IO.File.GetLastWriteTimeUtc(cacheFileName) >= System.IO.File.GetLastWriteTimeUtc(fileName) Then
                        Return True
                    End If

                    Dim previewStartInfo As New ProcessStartInfo(Application.ExecutablePath) With {
                        .CreateNoWindow = True,
                        .UseShellExecute = False,
                        .WindowStyle = ProcessWindowStyle.Hidden,
                        .WorkingDirectory = Application.StartupPath
                    }
                    ' The argument order (flag, source, cache, width, height) must match
                    ' GeneratePreviewAndClose, which reads args(2) to args(5); args(0) there is
                    ' the executable path.
                    previewStartInfo.ArgumentList.Add(CreatePreviewProcessArgument)
                    previewStartInfo.ArgumentList.Add(fileName)
                    previewStartInfo.ArgumentList.Add(cacheFileName)
                    previewStartInfo.ArgumentList.Add(RecentPreviewWidth.ToString(System.Globalization.CultureInfo.InvariantCulture))
                    previewStartInfo.ArgumentList.Add(RecentPreviewHeight.ToString(System.Globalization.CultureInfo.InvariantCulture))
                    ' Each argument is wrapped in double quotes, and any embedded quote is escaped
                    ' as \", so a path containing spaces stays a single token.
                    previewStartInfo.Arguments = String.Join(" ", previewStartInfo.ArgumentList.Select(Function(a) """" & a.Replace("""", "\""") & """")) ' Mono's Process.Start reads only Arguments.

                    Using previewProcess As Process = Process.Start(previewStartInfo)
                        If previewProcess Is Nothing Then Return False
                        Try
                            ' Setting the priority can throw, for example if the child has already
                            ' exited. The failure is ignored and the child keeps its default
                            ' priority.
                            previewProcess.PriorityClass = ProcessPriorityClass.BelowNormal
                        Catch
                        End Try

                        ' This stopwatch starts fresh after the mutex wait, so the worst case is
                        ' about twice the timeout plus the 3 s wait after Kill.
                        Dim processStopwatch As Stopwatch = Stopwatch.StartNew()
                        While Not previewProcess.WaitForExit(250)
                            If cancellationToken.IsCancellationRequested OrElse
                               processStopwatch.ElapsedMilliseconds >= RecentPreviewTimeoutMilliseconds Then
                                Try
                                    previewProcess.Kill()
                                    previewProcess.WaitForExit(3000)
                                Catch
                                End Try
                                ' After the kill, a cancellation surfaces as
                                ' OperationCanceledException rather than False, so callers can
                                ' tell a cancel apart from a timeout.
                                cancellationToken.ThrowIfCancellationRequested()
                                Return False
                            End If
                        End While
                        ' A zero exit code alone is not enough; the cache file must also exist.
                        Return previewProcess.ExitCode = 0 AndAlso System.IO.File.Exists(cacheFileName)
                    End Using
                Finally
                    ' The mutex is released only when it was acquired, because releasing a mutex
                    ' this thread does not own throws.
                    If mutexAcquired Then previewMutex.ReleaseMutex()
                End Try
            End Using
        Catch ex As OperationCanceledException
            ' Rethrown here so the general handler below does not turn a cancellation into a plain
            ' False.
            Throw
        Catch ex As Exception
            Trace.WriteLine("[IxviTo Home Preview] " + ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Renders many previews with one child process by handing it a temporary list file. It returns
    ''' True only for exit code 0, which GeneratePreviewBatch gives only when every listed item
    ''' rendered. Null, empty or mismatched arrays return False before anything is written. Unlike
    ''' the single-file path, it takes no mutex and does no freshness check.
    ''' </summary>
    Private Shared Function GenerateRecentPreviewBatch(fileNames As String(), cacheFileNames As String(), cancellationToken As CancellationToken) As Boolean
        If fileNames Is Nothing OrElse cacheFileNames Is Nothing OrElse
           fileNames.Length = 0 OrElse fileNames.Length <> cacheFileNames.Length Then
            Return False
        End If

        Dim batchFileName As String = Nothing
        Try
            batchFileName = System.IO.Path.Combine(System.IO.Path.GetTempPath(),
                "CyneVia.PreviewBatch." + Guid.NewGuid().ToString("N") + ".txt")
            Dim batchLines(fileNames.Length - 1) As String
            For i As Integer = 0 To fileNames.Length - 1
                ' Paths are made absolute because the child runs with the startup folder as its
                ' working directory. They are Base64-encoded UTF-8 so a tab or any other character
                ' in a path cannot break the tab-separated line format.
                Dim sourceLine As String = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(System.IO.Path.GetFullPath(fileNames(i))))
                Dim cacheLine As String = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(System.IO.Path.GetFullPath(cacheFileNames(i))))
                batchLines(i) = sourceLine + vbTab + cacheLine
            Next
            System.IO.File.WriteAllLines(batchFileName, batchLines, System.Text.Encoding.UTF8)

            Dim previewStartInfo As New ProcessStartInfo(Application.ExecutablePath) With {
                .CreateNoWindow = True,
                .UseShellExecute = False,
                .WindowStyle = ProcessWindowStyle.Hidden,
                .WorkingDirectory = Application.StartupPath
            }
            previewStartInfo.ArgumentList.Add(CreatePreviewBatchProcessArgument)
            previewStartInfo.ArgumentList.Add(batchFileName)
            previewStartInfo.ArgumentList.Add(RecentPreviewWidth.ToString(System.Globalization.CultureInfo.InvariantCulture))
            previewStartInfo.ArgumentList.Add(RecentPreviewHeight.ToString(System.Globalization.CultureInfo.InvariantCulture))
            previewStartInfo.Arguments = String.Join(" ", previewStartInfo.ArgumentList.Select(Function(a) """" & a.Replace("""", "\""") & """")) ' Mono's Process.Start reads only Arguments.

            Using previewProcess As Process = Process.Start(previewStartInfo)
                If previewProcess Is Nothing Then Return False
                Try
                    previewProcess.PriorityClass = ProcessPriorityClass.BelowNormal
                Catch
                End Try

                ' The timeout allows 15 s per file, caps that at 600000 ms and never drops below
                ' the single-file timeout. Example: 4 files give 60000 ms, unless
                ' RecentPreviewTimeoutMilliseconds is larger; 100 files give 1500000, capped to
                ' 600000.
                Dim timeoutMilliseconds As Integer = Math.Max(RecentPreviewTimeoutMilliseconds, Math.Min(600000, fileNames.Length * 15000))
                Dim processStopwatch As Stopwatch = Stopwatch.StartNew()
                While Not previewProcess.WaitForExit(100)
                    If cancellationToken.IsCancellationRequested OrElse
                       processStopwatch.ElapsedMilliseconds >= timeoutMilliseconds Then
                        Try
                            previewProcess.Kill()
                            previewProcess.WaitForExit(3000)
                        Catch
                        End Try
                        cancellationToken.ThrowIfCancellationRequested()
                        Return False
                    End If
                End While
                Return previewProcess.ExitCode = 0
            End Using
        Catch ex As OperationCanceledException
            Throw
        Catch ex As Exception
            Trace.WriteLine("[IxviTo Block Preview Batch] " + ex.Message)
            Return False
        Finally
            ' The list file is deleted whether the child succeeded, failed, timed out or was
            ' cancelled, and errors during deletion are ignored.
            If Not String.IsNullOrWhiteSpace(batchFileName) AndAlso System.IO.File.Exists(batchFileName) Then
                Try
                    System.IO.File.Delete(batchFileName)
                Catch
                End Try
            End If
        End Try
    End Function

    ''' <summary>
    ''' Reads an image without keeping its file open. The share flags let other processes rewrite or
    ''' delete the file during the read, and copying into a new Bitmap means the result no longer
    ''' depends on the stream, which Image.FromStream otherwise needs for the image's lifetime.
    ''' Returns Nothing on any failure, such as a missing or corrupt file.
    ''' </summary>
    Private Shared Function LoadUnlockedImage(fileName As String) As Image
        Try
            Using fileStream As New System.IO.FileStream(
                fileName,
                System.IO.FileMode.Open,
                System.IO.FileAccess.Read,
                System.IO.FileShare.ReadWrite Or System.IO.FileShare.Delete)
                Using sourceImage As Image = Image.FromStream(fileStream)
                    Return New Bitmap(sourceImage)
                End Using
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

#End Region

#Region "初期画面ハンドラ"
    ''' <summary>
    ''' Hides the file panel and shows the drawing panel with the ribbon on its second tab. The 3D
    ''' paint context is made current before focusing and invalidating, so the repaint draws into
    ''' this canvas. The null-conditional chain skips that step when there is no frame, view or
    ''' canvas yet.
    ''' </summary>
    Private Sub ShowDrawingScreen()
        KryptonRibbon1.SelectedTab = KryptonRibbon1.RibbonTabs(1)

        Call DisplayCmdOnRibbon()

        LA_LICENCE1.Text = APP_TYPE
        LA_LICENCE2.Text = APP_DATE

        MENU_TYPE = OZ_DRAW
        Call OzMenu(L_CLOSE)

        FIlePanel.Visible = False
        KryptonRibbon1.Visible = True
        Call CadCanvas1.UpdateScrollBar1()
        Call CadCanvas1.UpdateScrollBar2()
        DrawPanel.Visible = True
        Call DrawPanel.BringToFront()
        myFrame?.ActiveView?.Canvas?.PaintTo3D?.MakeCurrent()
        CadCanvas1.Focus()
        myFrame?.ActiveView?.InvalidateAll()
        CadCanvas1.Invalidate()
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' With a document already open here, a new document goes to a new process, and this window
        ' just returns to its drawing screen.
        If documentSessionActive Then
            If StartNewCyneViaInstance(NewDocumentProcessArgument) Then
                ShowDrawingScreen()
            End If
            Return
        End If

        ' Otherwise this window becomes the untitled document. Marking the session active sends
        ' later new or open requests to new processes.
        currentDocumentFilePath = Nothing
        documentSessionActive = True
        UpdateDocumentTitle()
        ShowDrawingScreen()
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Dim fileName = SelectDrawingFileToOpen()
        If String.IsNullOrWhiteSpace(fileName) Then
            Exit Sub
        End If

        OpenDocumentFromFileScreen(fileName)
    End Sub

    Private Sub OpenDocumentFromFileScreen(fileName As String)
        ' A blank or missing path shows a warning and falls back to the home page instead of
        ' attempting a load.
        If String.IsNullOrWhiteSpace(fileName) OrElse Not System.IO.File.Exists(fileName) Then
            MessageBox.Show(Me, RalveLin.UserInterface.DialogText.Get("指定されたファイルが見つかりません。") + Environment.NewLine + fileName, G_PROG_TITLE, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Call ShowFileHomePage()
            Exit Sub
        End If

        If documentSessionActive Then
            If StartNewCyneViaInstance(OpenDocumentProcessArgument, fileName) Then
                ShowDrawingScreen()
            End If
            Return
        End If

        Call OpenDocumentInCurrentProcess(fileName)
    End Sub

    Private Function SelectDrawingFileToOpen() As String
        Using dialog As New OpenFileDialog()
            dialog.Title = RalveLin.UserInterface.DialogText.Get("図面を開く")
            dialog.Filter = RalveLin.UserInterface.DialogText.Get("対応図面 (*.jdc;*.jdc.json;*.dxf;*.dwg;*.jww;*.p21;*.sfc;*.step;*.stp;*.sat;*.stl)|*.jdc;*.jdc.json;*.dxf;*.dwg;*.jww;*.p21;*.sfc;*.step;*.stp;*.sat;*.stl|") +
                            RalveLin.UserInterface.DialogText.Get("CyneVia図面 (*.jdc;*.jdc.json)|*.jdc;*.jdc.json|") +
                            RalveLin.UserInterface.DialogText.Get("DXF図面 (*.dxf)|*.dxf|DWG図面 (*.dwg)|*.dwg|Jw_cad図面 (*.jww)|*.jww|") +
                            "SXF P21 (*.p21)|*.p21|SXF SFC (*.sfc)|*.sfc|" +
                            RalveLin.UserInterface.DialogText.Get("STEPモデル (*.step;*.stp)|*.step;*.stp|ACIS SATモデル (*.sat)|*.sat|STLモデル (*.stl)|*.stl|すべてのファイル (*.*)|*.*")
            ' FilterIndex is 1-based, so the first entry, which combines every supported
            ' extension, is preselected.
            dialog.FilterIndex = 1
            dialog.CheckFileExists = True
            dialog.Multiselect = False

            If dialog.ShowDialog(Me) = DialogResult.OK Then
                Return dialog.FileName
            End If
        End Using
        Return Nothing
    End Function

    ''' <summary>
    ''' Loading is delegated to the frame's OpenProjectFile. Only after it succeeds are the path
    ''' stored, the session marked active and the line-pattern, width and color combos rebuilt for
    ''' the new document. A missing frame, a blank name or a failed load returns False with no state
    ''' changed. Preview rendering passes False for both options, so a headless render neither adds
    ''' to the recent files nor shows dialogs.
    ''' </summary>
    Private Function OpenDocumentInCurrentProcess(fileName As String,
                                                  Optional addToRecentFiles As Boolean = True,
                                                  Optional showErrors As Boolean = True) As Boolean
        If myFrame Is Nothing OrElse String.IsNullOrWhiteSpace(fileName) Then Return False
        If Not myFrame.OpenProjectFile(fileName, addToRecentFiles, showErrors) Then Return False

        currentDocumentFilePath = NormalizeDocumentFilePath(fileName)
        documentSessionActive = True
        Call HookSelectObjectChanged()
        Call RefreshLinePatternCombo()
        Call RefreshLineWidthCombo()
        Call RefreshColorCombo()
        UpdateDocumentTitle()
        ShowDrawingScreen()
        Return True
    End Function

    ''' <summary>
    ''' Global settings are saved before the launch. The Process object is disposed right away, so
    ''' the new window runs on its own. nextDocumentWindowIndex cycles through 1 to 1024: 5 becomes
    ''' 6, and 1024 wraps to 1. A failure is shown in a message box and returns False, leaving the
    ''' caller on its current screen.
    ''' </summary>
    Private Function StartNewCyneViaInstance(ParamArray arguments() As String) As Boolean
        Try
            ' The new window reads the global settings from their file, so this window's (a substitute font chosen
            ' on the Global page) are written there first.
            RalveLin.Settings.SaveGlobalSettings()
            Using newProcess = Process.Start(CreateDocumentProcessStartInfo(arguments))
                If newProcess Is Nothing Then
                    Throw New InvalidOperationException(RalveLin.UserInterface.DialogText.Get("新しいプロセスを開始できませんでした。"))
                End If
            End Using
            nextDocumentWindowIndex = (nextDocumentWindowIndex Mod 1024) + 1
            Return True
        Catch ex As Exception
            MessageBox.Show(Me, RalveLin.UserInterface.DialogText.Get("CyneViaを新しいウィンドウで起動できませんでした。") + Environment.NewLine + ex.Message, RalveLin.UserInterface.DialogText.Get("起動エラー"), MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' args(0) is the executable path, so a request needs at least two entries. Precedence is
    ''' preview flags first, then the new-document flag, then the open flag with its path in
    ''' args(2), then a bare existing path in args(1). An open flag without a path, or an unknown
    ''' argument that is not an existing file, leaves the home screen as it is.
    ''' </summary>
    Private Sub ProcessStartupDocumentRequest()
        Dim args = System.Environment.GetCommandLineArgs()
        If args Is Nothing OrElse args.Length <= 1 Then Return

        If IsPreviewGenerationRequest(args) Then
            Call GeneratePreviewAndClose(args)
            Return
        End If

        If String.Equals(args(1), NewDocumentProcessArgument, StringComparison.OrdinalIgnoreCase) Then
            currentDocumentFilePath = Nothing
            documentSessionActive = True
            UpdateDocumentTitle()
            ShowDrawingScreen()
            Return
        End If

        Dim startupFileName As String = Nothing
        If String.Equals(args(1), OpenDocumentProcessArgument, StringComparison.OrdinalIgnoreCase) Then
            If args.Length > 2 Then startupFileName = args(2)
        ElseIf System.IO.File.Exists(args(1)) Then
            startupFileName = args(1)
        End If

        If Not String.IsNullOrWhiteSpace(startupFileName) Then
            Call OpenDocumentInCurrentProcess(startupFileName)
        End If
    End Sub

    ''' <summary>
    ''' Matches either preview flag in args(1), ignoring case, and is safe to call with null or
    ''' short arrays.
    ''' </summary>
    Private Shared Function IsPreviewGenerationRequest(args As String()) As Boolean
        Return args IsNot Nothing AndAlso args.Length > 1 AndAlso
               (String.Equals(args(1), CreatePreviewProcessArgument, StringComparison.OrdinalIgnoreCase) OrElse
                String.Equals(args(1), CreatePreviewBatchProcessArgument, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' exitCode starts at 1, so any exception ends as a failure. The Finally block publishes the
    ''' code through Environment.ExitCode, which the parent reads as Process.ExitCode, and closes
    ''' the form. Single mode needs at least four arguments (executable, flag, input, output); width
    ''' and height are optional.
    ''' </summary>
    Private Sub GeneratePreviewAndClose(args As String())
        Dim exitCode As Integer = 1
        Try
            If String.Equals(args(1), CreatePreviewBatchProcessArgument, StringComparison.OrdinalIgnoreCase) Then
                exitCode = GeneratePreviewBatch(args)
            Else
                If args.Length < 4 Then
                    Throw New ArgumentException(RalveLin.UserInterface.DialogText.Get("使用方法: CyneVia.exe --create-preview <入力図面> <出力画像> [幅] [高さ]"))
                End If
                Dim previewWidth As Integer = ParsePreviewSize(args, 4, DefaultPreviewWidth)
                Dim previewHeight As Integer = ParsePreviewSize(args, 5, DefaultPreviewHeight)
                RenderPreviewFile(args(2), args(3), previewWidth, previewHeight)
                exitCode = 0
            End If
        Catch ex As Exception
            Trace.WriteLine("[IxviTo Preview] " + ex.ToString())
            Console.Error.WriteLine("[IxviTo Preview] " + ex.ToString())
        Finally
            Environment.ExitCode = exitCode
            Close()
        End Try
    End Sub

    ''' <summary>
    ''' Unlike single mode, the size arguments sit at indexes 3 and 4 because only one path precedes
    ''' them. Each non-blank line counts toward the total. A failing line is logged and the loop
    ''' moves on, but the run returns 1 if there were no lines or any line failed. Example: 3 lines
    ''' with 2 successes return 1.
    ''' </summary>
    Private Function GeneratePreviewBatch(args As String()) As Integer
        If args.Length < 3 Then
            Throw New ArgumentException(RalveLin.UserInterface.DialogText.Get("使用方法: CyneVia.exe --create-preview-batch <一覧ファイル> [幅] [高さ]"))
        End If

        Dim listFileName As String = System.IO.Path.GetFullPath(args(2))
        If Not System.IO.File.Exists(listFileName) Then
            Throw New System.IO.FileNotFoundException(RalveLin.UserInterface.DialogText.Get("プレビュー一覧が見つかりません。"), listFileName)
        End If

        Dim previewWidth As Integer = ParsePreviewSize(args, 3, DefaultPreviewWidth)
        Dim previewHeight As Integer = ParsePreviewSize(args, 4, DefaultPreviewHeight)
        Dim totalCount As Integer = 0
        Dim successCount As Integer = 0
        For Each line As String In System.IO.File.ReadLines(listFileName, System.Text.Encoding.UTF8)
            If String.IsNullOrWhiteSpace(line) Then Continue For
            totalCount += 1
            Try
                ' Exactly two fields are required, and a Base64 field cannot itself contain a tab.
                Dim parts = line.Split(CChar(vbTab), StringSplitOptions.None)
                If parts.Length <> 2 Then
                    Throw New FormatException(RalveLin.UserInterface.DialogText.Get("プレビュー一覧の行形式が不正です。"))
                End If
                Dim inputFileName = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(parts(0)))
                Dim outputFileName = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(parts(1)))
                RenderPreviewFile(inputFileName, outputFileName, previewWidth, previewHeight)
                successCount += 1
            Catch ex As Exception
                Trace.WriteLine("[IxviTo Preview Batch Item] " + ex.ToString())
                Console.Error.WriteLine("[IxviTo Preview Batch Item] " + ex.ToString())
            End Try
        Next
        If totalCount <= 0 OrElse successCount <> totalCount Then Return 1
        Return 0
    End Function

    ''' <summary>
    ''' Validates the paths, opens the drawing, picks a view, renders it and writes the image. The
    ''' image goes to a temporary file first and is then moved or replaced into place, so readers
    ''' never see a half-written output. Comparing the full paths case-insensitively stops the
    ''' drawing from being overwritten by its own preview.
    ''' </summary>
    Private Sub RenderPreviewFile(inputPath As String, outputPath As String, previewWidth As Integer, previewHeight As Integer)
        Dim inputFullPath As String = System.IO.Path.GetFullPath(inputPath)
        Dim outputFullPath As String = System.IO.Path.GetFullPath(outputPath)
        Dim temporaryPath As String = Nothing
        Try
            If Not System.IO.File.Exists(inputFullPath) Then
                Throw New System.IO.FileNotFoundException(RalveLin.UserInterface.DialogText.Get("プレビュー対象の図面が見つかりません。"), inputFullPath)
            End If
            If String.Equals(inputFullPath, outputFullPath, StringComparison.OrdinalIgnoreCase) Then
                Throw New ArgumentException(RalveLin.UserInterface.DialogText.Get("入力図面と出力画像には別のパスを指定してください。"))
            End If

            ' The format is resolved before the drawing is opened, so an unsupported extension
            ' fails without loading anything.
            Dim format As System.Drawing.Imaging.ImageFormat = GetPreviewImageFormat(outputFullPath)
            ' In startupPreviewMode the frame opens the file directly, skipping the session and UI
            ' updates; otherwise the full open path runs without recent-file or error side
            ' effects.
            Dim opened As Boolean = If(startupPreviewMode,
                myFrame IsNot Nothing AndAlso myFrame.OpenProjectFile(inputFullPath, False, False),
                OpenDocumentInCurrentProcess(inputFullPath, False, False))
            If Not opened Then
                Throw New System.InvalidOperationException(RalveLin.UserInterface.DialogText.Get("図面を開けなかったため、プレビューを作成できません。"))
            End If

            Dim previewView As IView = GetPreviewView()
            If previewView Is Nothing Then
                Throw New System.InvalidOperationException(RalveLin.UserInterface.DialogText.Get("プレビューに使用できる保存ビューがありません。"))
            End If

            Dim outputDirectory As String = System.IO.Path.GetDirectoryName(outputFullPath)
            If Not String.IsNullOrWhiteSpace(outputDirectory) Then
                System.IO.Directory.CreateDirectory(outputDirectory)
            End If
            ' The temporary file sits next to the output, so the final Replace or Move stays
            ' inside one folder.
            temporaryPath = outputFullPath & "." & Guid.NewGuid().ToString("N") & ".tmp"
            Using previewBitmap As Bitmap = CreateSavedViewPreviewBitmap(previewView, previewWidth, previewHeight)
                previewBitmap.Save(temporaryPath, format)
            End Using
            If System.IO.File.Exists(outputFullPath) Then System.IO.File.Replace(temporaryPath, outputFullPath, Nothing) Else System.IO.File.Move(temporaryPath, outputFullPath)
            ' Clearing the path marks success, so the Finally block keeps the output and deletes
            ' the temporary file only after a failure.
            temporaryPath = Nothing
        Finally
            If Not String.IsNullOrWhiteSpace(temporaryPath) AndAlso System.IO.File.Exists(temporaryPath) Then
                Try : System.IO.File.Delete(temporaryPath) : Catch : End Try
            End If
        End Try
    End Sub

    ''' <summary>
    ''' A missing argument keeps the fallback. An argument that does not parse leaves value at 0,
    ''' because TryParse writes 0 on failure, and the clamp then raises it to MinimumPreviewSize.
    ''' Example: "abc" gives MinimumPreviewSize, not the fallback.
    ''' </summary>
    Private Shared Function ParsePreviewSize(args As String(), index As Integer, fallback As Integer) As Integer
        Dim value As Integer = fallback
        If args IsNot Nothing AndAlso args.Length > index Then Integer.TryParse(args(index), value)
        Return Math.Max(MinimumPreviewSize, Math.Min(MaximumPreviewSize, value))
    End Function

    ''' <summary>
    ''' Prefers the active view when it is a model or layout view. An active animated view is
    ''' replaced by a model view of the same model. Otherwise the first model or layout view in
    ''' AllViews is used, and Nothing is returned when none exists.
    ''' </summary>
    Private Function GetPreviewView() As IView
        If myFrame Is Nothing Then Return Nothing
        Dim activeView As IView = myFrame.ActiveView
        If TypeOf activeView Is ModelView OrElse TypeOf activeView Is LayoutView Then Return activeView
        If TypeOf activeView Is AnimatedView Then
            For Each view As IView In myFrame.AllViews
                If TypeOf view Is ModelView AndAlso Object.ReferenceEquals(view.Model, activeView.Model) Then Return view
            Next
        End If
        For Each view As IView In myFrame.AllViews
            If TypeOf view Is ModelView OrElse TypeOf view Is LayoutView Then Return view
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Model views are drawn through PaintToOpenGL.PaintToBitmap and layout views through their own
    ''' CreatePreviewBitmap; any other view type throws. The caller owns and disposes the returned
    ''' bitmap.
    ''' </summary>
    Private Shared Function CreateSavedViewPreviewBitmap(view As IView, previewWidth As Integer, previewHeight As Integer) As Bitmap
        Dim savedModelView As ModelView = TryCast(view, ModelView)
        If savedModelView IsNot Nothing Then
            Return RalveLin.Forms.PaintToOpenGL.PaintToBitmap(savedModelView, previewWidth, previewHeight, 1.08, 0.0, Nothing, 0.0, 0.0, 0.0, 0.0, True, 8.0, 0.25)
        End If
        Dim savedLayoutView As LayoutView = TryCast(view, LayoutView)
        If savedLayoutView IsNot Nothing Then Return savedLayoutView.CreatePreviewBitmap(previewWidth, previewHeight)
        Throw New NotSupportedException("The saved active view cannot be rendered as a preview.")
    End Function

    ''' <summary>
    ''' The extension is matched case-insensitively, so "a.PNG" gives Png. Something like ".gif"
    ''' throws, and in a child process that becomes exit code 1.
    ''' </summary>
    Private Shared Function GetPreviewImageFormat(fileName As String) As System.Drawing.Imaging.ImageFormat
        Select Case System.IO.Path.GetExtension(fileName).ToLowerInvariant()
            Case ".jpg", ".jpeg" : Return System.Drawing.Imaging.ImageFormat.Jpeg
            Case ".bmp" : Return System.Drawing.Imaging.ImageFormat.Bmp
            Case ".png" : Return System.Drawing.Imaging.ImageFormat.Png
            Case Else
                Throw New NotSupportedException(RalveLin.UserInterface.DialogText.Get("プレビュー画像は PNG、JPEG、BMP 形式で出力してください。"))
        End Select
    End Function

    ''' <summary>
    ''' Installs two callbacks on Project, so export code asks this form whether a format is allowed
    ''' and tells it when one is refused.
    ''' </summary>
    Private Sub ConfigureExportLicensePolicy()
        RalveLin.Project.ExportFormatPermissionEvaluator = AddressOf IsExportFormatAllowed
        RalveLin.Project.ExportFormatDenied = AddressOf ShowExportFormatDenied
    End Sub

    ''' <summary>
    ''' A format outside FreeRestrictedExportFormats is always allowed after normalization. A
    ''' restricted one needs an active session on the STD or PRO plan.
    ''' </summary>
    Private Function IsExportFormatAllowed(format As String) As Boolean
        Dim normalized As String = RalveLin.Project.NormalizeExportFormat(format)
        If Not FreeRestrictedExportFormats.Contains(normalized) Then Return True
        Dim session As LicenseSession = LicenseManager.CurrentSession
        Return session.IsActive AndAlso (session.Plan = AppLicensePlan.STD OrElse session.Plan = AppLicensePlan.PRO)
    End Function

    ''' <summary>
    ''' Does nothing in preview mode or while the form is being disposed. A call from another thread
    ''' is re-invoked on the UI thread. The license labels are refreshed before the message, and
    ''' "stp" is shown as STEP.
    ''' </summary>
    Private Sub ShowExportFormatDenied(format As String)
        If startupPreviewMode OrElse IsDisposed OrElse Disposing Then Return
        If IsHandleCreated AndAlso InvokeRequired Then
            Invoke(New Action(Of String)(AddressOf ShowExportFormatDenied), format)
            Return
        End If
        RefreshLicenseState(False)
        Dim displayFormat As String = If(String.Equals(format, "stp", StringComparison.OrdinalIgnoreCase), "STEP", format.ToUpperInvariant())
        MessageBox.Show(Me, DialogText.Format("Freeバージョンでは、{0}ファイル形式は出力できません。", displayFormat) & vbCrLf & DialogText.Get("STDバージョン以上で対応可能です。"), DialogText.Get("ライセンス機能制限"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
    End Sub

    ''' <summary>
    ''' Maps the session to APP_TYPE and APP_DATE; an active session on any other plan still shows
    ''' FREE. The labels are null-checked before use, and the analysis and sheet-metal states are
    ''' refreshed every time. Notifications appear only when requested, and an expired license takes
    ''' precedence over the renewal reminder.
    ''' </summary>
    Private Sub RefreshLicenseState(showNotifications As Boolean)
        Dim session = LicenseManager.CurrentSession
        If session.IsActive Then
            Select Case session.Plan
                Case AppLicensePlan.STD
                    APP_TYPE = "STD"
                Case AppLicensePlan.PRO
                    APP_TYPE = "PRO"
                Case Else
                    APP_TYPE = "FREE"
            End Select

            APP_DATE = If(session.ValidUntil.HasValue,
                          RalveLin.UserInterface.DialogText.Format("(有効期限: {0:yyyy/MM/dd}迄)", session.ValidUntil.Value.ToLocalTime()),
                          "")
        Else
            APP_TYPE = "FREE"
            APP_DATE = RalveLin.UserInterface.DialogText.Get(FreeLicenseDescription)
        End If

        If LA_LICENCE1 IsNot Nothing Then
            LA_LICENCE1.Text = APP_TYPE
        End If
        If LA_LICENCE2 IsNot Nothing Then
            LA_LICENCE2.Text = APP_DATE
        End If
        UpdateAnalysisLicenseState()
        UpdateSheetMetalLicenseState()

        If Not showNotifications Then Exit Sub

        If session.IsExpired Then
            MessageBox.Show(Me, RalveLin.UserInterface.DialogText.Format("ご契約のライセンス（{0}版）は有効期限（{1:yyyy/MM/dd}）を過ぎています。", session.Plan, session.ValidUntil.Value.ToLocalTime()) & Environment.NewLine & RalveLin.UserInterface.DialogText.Get("Freeモードで起動します。更新をご希望の場合はマイページよりお手続きください。"), RalveLin.UserInterface.DialogText.Get("ライセンス期限切れ"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
        ElseIf session.IsActive AndAlso session.DaysRemaining <= 7 Then
            MessageBox.Show(Me, RalveLin.UserInterface.DialogText.Format("ライセンスの有効期限まであと {0} 日です（{1:yyyy/MM/dd}迄）。", session.DaysRemaining, session.ValidUntil.Value.ToLocalTime()), RalveLin.UserInterface.DialogText.Get("ライセンス更新案内"), MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    Private Sub Licence_Click(sender As Object, e As EventArgs) Handles Licence.Click
        Using licenseForm As New LicenseForm()
            licenseForm.ShowDialog(Me)
        End Using

        ' Refreshes without notifications after the dialog closes, so the labels pick up any
        ' license change made in it.
        RefreshLicenseState(False)
    End Sub

#End Region
End Class
