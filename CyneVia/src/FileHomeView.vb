' Shows recent files as preview cards in a flow panel, fills a details pane for the hovered or
' clicked card, and loads card previews one at a time through a caller-supplied delegate.
' ShowRecentFiles rebuilds the whole view: it cancels earlier preview work, drops files that no
' longer exist, and adds one card per remaining file. Resizing recomputes how many cards fit, and
' only those are marked as displayed and get previews. The fields previewGeneration and
' previewCancellation retire loaders left over from earlier rebuilds. previewLoadRunning allows
' one active loader, and rebuildingRecentFiles mutes resize handling while a rebuild is in
' progress.
Imports System.ComponentModel
Imports System.IO
Imports System.Threading

Partial Public Class FileHomeView
    ''' <summary>
    ''' The view takes ownership of the returned image. A result of Nothing, or one that arrives
    ''' after cancellation or a rebuild, is disposed. An exception other than cancellation marks
    ''' that card as having no preview.
    ''' </summary>
    Public Delegate Function PreviewProviderDelegate(
        fileName As String,
        cancellationToken As CancellationToken) _
        As Task(Of Image)

    ''' <summary>
    ''' Raised by clicking a card and by the open button; the view itself never opens the file.
    ''' </summary>
    Public Event FileOpenRequested(fileName As String)

    Private previewProvider As PreviewProviderDelegate
    ''' <summary>
    ''' Replaced on every rebuild; cancelling the old source stops the loader that was started for
    ''' the previous card list.
    ''' </summary>
    Private previewCancellation As CancellationTokenSource
    Private selectedFileName As String
    ''' <summary>
    ''' Owned by the view and disposed when it is replaced, so it is always a separate copy of a
    ''' card's image.
    ''' </summary>
    Private detailsPreviewImage As Image
    ''' <summary>
    ''' Incremented on each rebuild. A loader captures the value at start and stops once the two
    ''' differ, so stale loaders never touch the current cards or flags.
    ''' </summary>
    Private previewGeneration As Integer
    ''' <summary>
    ''' Keeps at most one loader running for the current generation. A rebuild resets it, so a new
    ''' loader can start even while a stale one is still awaiting.
    ''' </summary>
    Private previewLoadRunning As Boolean
    ''' <summary>
    ''' While True, SizeChanged events raised by the rebuild's own layout passes are ignored, so
    ''' visibility is never computed on a half-built card list.
    ''' </summary>
    Private rebuildingRecentFiles As Boolean
    Private ReadOnly cards As New List(Of RecentFileCard)

    Public Sub New()
        InitializeComponent()
        DoubleBuffered = True
        AddHandler RecentFilesFlow.SizeChanged, AddressOf OnRecentFilesFlowSizeChanged
        AddHandler Disposed, AddressOf OnFileHomeViewDisposed
    End Sub

    ''' <summary>
    ''' Steps run in this order: retire old previews, clear cards and details, build new hidden
    ''' cards, then reveal as many as fit. Layout is suspended and the split container hidden so the
    ''' rebuild paints once. Preview loading starts only after the Finally block has restored layout
    ''' and cleared the rebuild flag.
    ''' </summary>
    Public Sub ShowRecentFiles(
        fileNames As IEnumerable(Of String),
        provider As PreviewProviderDelegate)

        rebuildingRecentFiles = True
        SplitContainerHome.Visible = False
        SuspendLayout()
        SplitContainerHome.SuspendLayout()
        RecentFilesPanel.SuspendLayout()
        FileDetailsPanel.SuspendLayout()
        RecentFilesFlow.SuspendLayout()
        Dim hasFileCards = False
        Try
            ' Cancel before Dispose so a loader still awaiting sees the request.
            previewCancellation?.Cancel()
            previewCancellation?.Dispose()
            previewCancellation = New CancellationTokenSource()
            previewGeneration += 1
            previewLoadRunning = False
            previewProvider = provider

            ClearCards()
            ResetDetails()

            ' ToArray evaluates the filter once, so each path is checked against the disk only
            ' once. If nothing survives, a message replaces the cards.
            Dim existingFileNames = fileNames.
                Where(Function(path) Not String.IsNullOrWhiteSpace(path) AndAlso
                          IO.File.Exists(path)).
                ToArray()

            hasFileCards = existingFileNames.Length > 0
            If Not hasFileCards Then
                AddEmptyMessage()
            Else
                Dim newCards As New List(Of Control)(existingFileNames.Length)

                For Each fileName In existingFileNames
                    ' Created hidden so the bulk add does not lay out every card;
                    ' UpdateResponsiveCardVisibility reveals only those that fit.
                    Dim card As New RecentFileCard(fileName) With {.Visible = False}
                    AddHandler card.CardActivated, AddressOf OnCardActivated
                    AddHandler card.CardHovered, AddressOf OnCardHovered

                    cards.Add(card)
                    newCards.Add(card)
                Next

                RecentFilesFlow.Controls.AddRange(newCards.ToArray())
                UpdateResponsiveCardVisibility()

                ' Capacity is at least 1, so this is always the first card in list order.
                Dim firstCard = cards.FirstOrDefault(Function(card) card.DisplayOnHome)
                If firstCard IsNot Nothing Then ShowDetails(firstCard)
            End If
        Finally
            RecentFilesFlow.ResumeLayout(False)
            FileDetailsPanel.ResumeLayout(False)
            RecentFilesPanel.ResumeLayout(False)
            SplitContainerHome.ResumeLayout(False)
            ResumeLayout(False)
            SplitContainerHome.PerformLayout()
            RecentFilesPanel.PerformLayout()
            FileDetailsPanel.PerformLayout()
            RecentFilesFlow.PerformLayout()
            ' Recomputed after the layout passes because the flow panel's client size may have
            ' changed while SizeChanged handling was muted.
            If hasFileCards Then UpdateResponsiveCardVisibility()
            rebuildingRecentFiles = False
            SplitContainerHome.Visible = True
            Invalidate(True)
        End Try

        ' Outside the Try so it runs only after a rebuild that completed without throwing.
        If hasFileCards Then RequestVisiblePreviews()
    End Sub

    Private Sub OnRecentFilesFlowSizeChanged(sender As Object, e As EventArgs)
        ' Skips rebuild-time resizes and the empty state, where the only child is the message
        ' label.
        If rebuildingRecentFiles OrElse cards.Count = 0 Then Return

        ApplyResponsiveCardVisibility()
        RequestVisiblePreviews()
    End Sub

    Private Sub ApplyResponsiveCardVisibility()
        RecentFilesFlow.SuspendLayout()
        Try
            UpdateResponsiveCardVisibility()
        Finally
            RecentFilesFlow.ResumeLayout(True)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the first N cards in list order and hides the rest. Hidden cards get DisplayOnHome
    ''' False, so the loader skips them until a resize reveals them.
    ''' </summary>
    Private Sub UpdateResponsiveCardVisibility()
        Dim visibleCount = CalculateVisibleCardCapacity()
        For i = 0 To cards.Count - 1
            Dim visible = i < visibleCount
            cards(i).DisplayOnHome = visible
            cards(i).Visible = visible
        Next
    End Sub

    ''' <summary>
    ''' Each card takes its size plus margins, 248 by 208. Example: a 520 by 430 client area with no
    ''' padding gives 520 \ 248 = 2 columns and 430 \ 208 = 2 rows, so 4 cards. A zero-sized panel,
    ''' as before the first layout, returns 1.
    ''' </summary>
    Private Function CalculateVisibleCardCapacity() As Integer
        If RecentFilesFlow.ClientSize.Width <= 0 OrElse
            RecentFilesFlow.ClientSize.Height <= 0 Then
            Return 1
        End If

        Const cardWidth = RecentFileCard.CardWidth +
            RecentFileCard.CardHorizontalMargin
        Const cardHeight = RecentFileCard.CardHeight +
            RecentFileCard.CardVerticalMargin
        Dim availableWidth = Math.Max(
            1,
            RecentFilesFlow.ClientSize.Width - RecentFilesFlow.Padding.Horizontal)
        Dim availableHeight = Math.Max(
            1,
            RecentFilesFlow.ClientSize.Height - RecentFilesFlow.Padding.Vertical)
        Dim columns = Math.Max(1, availableWidth \ cardWidth)
        Dim rows = Math.Max(1, availableHeight \ cardHeight)
        Return Math.Max(1, columns * rows)
    End Function

    ''' <summary>
    ''' Starts a loader only if none is running and some displayed card has no preview yet. The
    ''' loader gets the current generation and token.
    ''' </summary>
    Private Sub RequestVisiblePreviews()
        If previewProvider Is Nothing OrElse previewCancellation Is Nothing OrElse
            previewLoadRunning Then Return
        If Not cards.Any(Function(card) card.DisplayOnHome AndAlso
                          Not card.PreviewLoadStarted) Then Return

        previewLoadRunning = True
        ' Async Sub, so this returns at the loader's first Await and errors are handled inside the
        ' loader.
        LoadVisiblePreviewsAsync(previewGeneration, previewCancellation.Token)
    End Sub

    Private Sub OnCardActivated(sender As RecentFileCard)
        ShowDetails(sender)
        RaiseEvent FileOpenRequested(sender.FileName)
    End Sub

    Private Sub OnCardHovered(sender As RecentFileCard)
        ShowDetails(sender)
    End Sub

    ''' <summary>
    ''' Ignores cards whose file has disappeared since the list was built. If the card has no
    ''' preview yet, the copy is Nothing and the details preview is cleared; the loader fills it
    ''' later if this file is still selected.
    ''' </summary>
    Private Sub ShowDetails(card As RecentFileCard)
        If card Is Nothing OrElse Not IO.File.Exists(card.FileName) Then Return

        selectedFileName = card.FileName
        Dim fileInfo As New FileInfo(card.FileName)
        FileNameValueLabel.Text = fileInfo.Name
        PathValueLabel.Text = fileInfo.FullName
        PathValueLabel.Tag = fileInfo.FullName
        TypeValueLabel.Text = GetDocumentTypeName(fileInfo.FullName)
        UpdatedValueLabel.Text = fileInfo.LastWriteTime.ToString("yyyy/MM/dd HH:mm")
        OpenFileButton.Enabled = True
        OpenFolderButton.Enabled = True
        SetDetailsPreview(card.CreatePreviewCopy())
    End Sub

    ''' <summary>
    ''' Checked before GetExtension, which would return only ".json" for this double extension.
    ''' </summary>
    Private Shared Function GetDocumentTypeName(fileName As String) As String
        If fileName.EndsWith(".jdc.json", StringComparison.OrdinalIgnoreCase) Then
            Return RalveLin.UserInterface.DialogText.Get("CyneVia JSON図面")
        End If

        Select Case Path.GetExtension(fileName).ToLowerInvariant()
            Case ".jdc" : Return RalveLin.UserInterface.DialogText.Get("CyneVia図面")
            Case ".dxf" : Return RalveLin.UserInterface.DialogText.Get("DXF図面")
            Case ".dwg" : Return RalveLin.UserInterface.DialogText.Get("DWG図面")
            Case ".jww" : Return RalveLin.UserInterface.DialogText.Get("Jw_cad図面")
            Case ".step", ".stp" : Return RalveLin.UserInterface.DialogText.Get("STEPモデル")
            Case ".stl" : Return RalveLin.UserInterface.DialogText.Get("STLモデル")
            Case Else : Return RalveLin.UserInterface.DialogText.Get("図面ファイル")
        End Select
    End Function

    Private Sub OpenFileButton_Click(sender As Object, e As EventArgs) Handles OpenFileButton.Click
        ' Re-checks the file, because it may have been removed after it was selected.
        If String.IsNullOrWhiteSpace(selectedFileName) OrElse Not IO.File.Exists(selectedFileName) Then Return

        RaiseEvent FileOpenRequested(selectedFileName)
    End Sub

    Private Sub OpenFolderButton_Click(sender As Object, e As EventArgs) Handles OpenFolderButton.Click
        If String.IsNullOrWhiteSpace(selectedFileName) Then Return

        Dim directoryName = Path.GetDirectoryName(selectedFileName)
        If String.IsNullOrWhiteSpace(directoryName) OrElse Not IO.Directory.Exists(
            directoryName) Then Return

        Try
            ' With UseShellExecute, the folder path is opened by the shell's default handler
            ' instead of being run as a program.
            Process.Start(New ProcessStartInfo(directoryName) With
                {.UseShellExecute = True})
        Catch ex As Exception
            MessageBox.Show(
                Me,
                $"{RalveLin.UserInterface.DialogText.Get("保存場所を開けませんでした。")}{Environment.NewLine}{ex.Message}",
                "CyneVia",
                MessageBoxButtons.OK,
                MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub AddEmptyMessage()
        Dim emptyLabel As New Label With {
            .AutoSize = False,
            .Font = New Font("Yu Gothic UI", 11.0F),
            .ForeColor = Color.LightSteelBlue,
            .Margin = New Padding(10, 20, 10, 10),
            .Size = New Size(520, 70),
            .Text =
                $"{RalveLin.UserInterface.DialogText.Get("最近使用したファイルはありません。")}{Environment.NewLine}{RalveLin.UserInterface.DialogText.Get("左側の「新規作成」または「開く」から作業を開始できます。")}",
            .TextAlign = ContentAlignment.MiddleLeft
        }
        RecentFilesFlow.Controls.Add(emptyLabel)
    End Sub

    ''' <summary>
    ''' Puts the details pane back to its placeholder state and disables both buttons until a card
    ''' is selected.
    ''' </summary>
    Private Sub ResetDetails()
        selectedFileName = Nothing
        FileNameValueLabel.Text = RalveLin.UserInterface.DialogText.Get("ファイルを選択してください")
        PathValueLabel.Text = RalveLin.UserInterface.DialogText.Get("サムネイルにマウスを合わせるとファイル情報を表示します。")
        PathValueLabel.Tag = Nothing
        TypeValueLabel.Text = "－"
        UpdatedValueLabel.Text = "－"
        OpenFileButton.Enabled = False
        OpenFolderButton.Enabled = False
        SetDetailsPreview(Nothing)
    End Sub

    Private Sub ClearCards()
        ' Iterates a snapshot because disposing a child removes it from the collection. Disposing
        ' a card also disposes its preview image.
        For Each control As Control In RecentFilesFlow.Controls.Cast(Of Control)().ToArray()
            control.Dispose()
        Next

        RecentFilesFlow.Controls.Clear()
        cards.Clear()
    End Sub

    ''' <summary>
    ''' The new image is assigned before the old one is disposed, so the PictureBox never holds a
    ''' disposed image.
    ''' </summary>
    Private Sub SetDetailsPreview(image As Image)
        Dim previousImage = detailsPreviewImage
        detailsPreviewImage = image
        DetailsPreview.Image = detailsPreviewImage
        previousImage?.Dispose()
    End Sub

    ''' <summary>
    ''' Cancelling here makes any awaiting loader exit at its next check.
    ''' </summary>
    Private Sub OnFileHomeViewDisposed(sender As Object, e As EventArgs)
        previewCancellation?.Cancel()
        previewCancellation?.Dispose()
        previewCancellation = Nothing
        detailsPreviewImage?.Dispose()
        detailsPreviewImage = Nothing
    End Sub

    ''' <summary>
    ''' A clickable card holding a preview area, the file name and its folder. Every child forwards
    ''' click and hover, so the whole card reacts.
    ''' </summary>
    Private NotInheritable Class RecentFileCard
        Inherits Panel

        Public Const CardWidth = 230
        Public Const CardHeight = 190
        Public Const CardHorizontalMargin = 18
        ''' <summary>
        ''' Both margins equal the 9-pixel Margin on each side, so these must change together with
        ''' it.
        ''' </summary>
        Public Const CardVerticalMargin = 18

        Public Event CardActivated(sender As RecentFileCard)
        Public Event CardHovered(sender As RecentFileCard)

        Private ReadOnly previewBox As PictureBox
        Private ReadOnly nameLabel As Label
        Private ReadOnly pathLabel As Label
        Private Shared ReadOnly statusFont As New Font("Yu Gothic UI", 8.5F)
        Private Shared ReadOnly nameFont As New Font("Yu Gothic UI", 10.0F, FontStyle.Bold)
        Private Shared ReadOnly pathFont As New Font("Yu Gothic UI", 8.0F)

        Public ReadOnly Property FileName As String

        ''' <summary>
        ''' Set only by the visibility pass; the loader and the first-card choice read it.
        ''' </summary>
        Public Property DisplayOnHome As Boolean

        ''' <summary>
        ''' Set once by the loader and never reset, so each card's preview is requested at most
        ''' once, even after a failure.
        ''' </summary>
        Public Property PreviewLoadStarted As Boolean

        Public Sub New(fileName As String)
            Me.FileName = Path.GetFullPath(fileName)
            BackColor = Color.FromArgb(31, 102, 139)
            BorderStyle = BorderStyle.FixedSingle
            Cursor = Cursors.Hand
            Margin = New Padding(9)
            Padding = New Padding(7)
            Size = New Size(CardWidth, CardHeight)

            previewBox = New PictureBox With {
                .BackColor = Color.FromArgb(18, 58, 108),
                .Cursor = Cursors.Hand,
                .Dock = DockStyle.Top,
                .Height = 128,
                .SizeMode = PictureBoxSizeMode.Zoom,
                .TabStop = False
            }

            nameLabel = New Label With {
                .AutoEllipsis = True,
                .Cursor = Cursors.Hand,
                .Dock = DockStyle.Top,
                .Font = nameFont,
                .ForeColor = Color.White,
                .Height = 26,
                .Padding = New Padding(1, 4, 1, 0),
                .Text = Path.GetFileName(Me.FileName)
            }

            pathLabel = New Label With {
                .AutoEllipsis = True,
                .Cursor = Cursors.Hand,
                .Dock = DockStyle.Fill,
                .Font = pathFont,
                .ForeColor = Color.LightSteelBlue,
                .Padding = New Padding(1, 1, 1, 0),
                .Text = Path.GetDirectoryName(Me.FileName)
            }

            ' Docked controls are laid out from the last added, so adding in reverse puts the
            ' preview on top, the name below it, and the path in the rest.
            Controls.Add(pathLabel)
            Controls.Add(nameLabel)
            Controls.Add(previewBox)
            SetStatusText(RalveLin.UserInterface.DialogText.Get("プレビュー作成中…"))
            WireInteraction(Me)
            WireInteraction(previewBox)
            WireInteraction(nameLabel)
            WireInteraction(pathLabel)
        End Sub

        ''' <summary>
        ''' Takes ownership of the image, disposes any earlier one, and removes the status label.
        ''' </summary>
        Public Sub SetPreview(image As Image)
            Dim previousImage = previewBox.Image
            previewBox.Image = image
            previousImage?.Dispose()
            ClearPreviewStatus()
        End Sub

        Public Sub SetPreviewUnavailable()
            SetStatusText(RalveLin.UserInterface.DialogText.Get("プレビューを作成できませんでした"))
        End Sub

        ''' <summary>
        ''' Returns an independent bitmap so the details pane can dispose its copy without affecting
        ''' the card.
        ''' </summary>
        Public Function CreatePreviewCopy() As Image
            Return If(previewBox.Image Is Nothing, Nothing, New Bitmap(previewBox.Image))
        End Function

        ''' <summary>
        ''' The status label sits inside the preview box and is wired too, so clicks on it still
        ''' activate the card.
        ''' </summary>
        Private Sub SetStatusText(text As String)
            ClearPreviewStatus()
            Dim label As New Label With {
            .BackColor = Color.Transparent,
            .Dock = DockStyle.Fill,
            .Font = statusFont,
            .ForeColor = Color.LightSteelBlue,
            .Text = text,
            .TextAlign = ContentAlignment.MiddleCenter
            }
            WireInteraction(label)
            previewBox.Controls.Add(label)
        End Sub

        Private Sub ClearPreviewStatus()
            For Each control As Control In previewBox.Controls.Cast(Of Control)().ToArray()
                control.Dispose()
            Next

            previewBox.Controls.Clear()
        End Sub

        ''' <summary>
        ''' The handlers capture the card, so every event reports the card, not the child control.
        ''' They are never removed and go away with the controls.
        ''' </summary>
        Private Sub WireInteraction(control As Control)
            AddHandler control.Click,
                Sub(sender, e) RaiseEvent CardActivated(Me)
            AddHandler control.MouseEnter,
                Sub(sender, e) RaiseEvent CardHovered(Me)
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                ' The card owns the preview image, so it is detached and disposed here along with
                ' the card.
                Dim image = previewBox?.Image
                If previewBox IsNot Nothing Then previewBox.Image = Nothing
                image?.Dispose()
            End If

            MyBase.Dispose(disposing)
        End Sub
    End Class

    ''' <summary>
    ''' Each pass takes the first displayed card without a started preview, marks it, awaits the
    ''' provider, and installs the result, so previews load one at a time in list order. The loop
    ''' ends on cancellation, on a generation change, or when no card is waiting.
    ''' </summary>
    Private Async Sub LoadVisiblePreviewsAsync(
        generation As Integer,
        cancellationToken As CancellationToken)

        If previewProvider Is Nothing Then Return

        Try
            While True
                If cancellationToken.IsCancellationRequested OrElse
                    generation <> previewGeneration Then Exit While
                Dim card As RecentFileCard = Me.cards.FirstOrDefault(
                    Function(candidate) candidate.DisplayOnHome AndAlso
                                            Not candidate.PreviewLoadStarted)
                If card Is Nothing Then Exit While

                ' Marked before the Await so later passes and resize-triggered requests skip this
                ' card while it loads.
                card.PreviewLoadStarted = True

                Try
                    Dim image As Image = Await previewProvider(
                        card.FileName,
                        cancellationToken)
                    ' The view may have been rebuilt or disposed during the Await, so the result
                    ' is discarded then.
                    If cancellationToken.IsCancellationRequested OrElse
                        generation <> previewGeneration Then
                        image?.Dispose()
                        Exit While
                    End If

                    ' The image is installed only if the card is still in the list; in every other
                    ' case it is disposed so nothing leaks.
                    If image IsNot Nothing AndAlso Me.cards.Contains(card) Then
                        card.SetPreview(image)

                        ' If this card's file is the one shown in the details pane, the pane gets
                        ' a fresh copy of the new preview.
                        If String.Equals(Me.selectedFileName,
                                        card.FileName,
                                        StringComparison.OrdinalIgnoreCase) Then
                            Me.SetDetailsPreview(card.CreatePreviewCopy())
                        End If
                    Else
                        image?.Dispose()
                    End If
                Catch ex As OperationCanceledException
                    Exit While
                Catch ex As Exception
                    ' Other failures mark only this card and the loop goes on to the next.
                    card.SetPreviewUnavailable()
                End Try
            End While
        Finally
            ' A stale loader leaves the flag alone because the rebuild already reset it and may
            ' have started a loader of its own. A current one restarts if a resize revealed cards
            ' while the running flag blocked new requests.
            If generation = previewGeneration Then
                previewLoadRunning = False

                If Not cancellationToken.IsCancellationRequested AndAlso
                    Me.cards.Any(Function(card) card.DisplayOnHome AndAlso
                                     Not card.PreviewLoadStarted) Then
                    RequestVisiblePreviews()
                End If
            End If
        End Try
    End Sub


End Class
