using System;
using System.Collections.Generic;
using RalveLin.GeoObject;
using RalveLin.UserInterface;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace RalveLin.Forms;

internal sealed class MTextEditorOverlay : UserControl
{
    private readonly MText mtext;
    private readonly RichTextBox editor;
    private readonly ToolStripButton boldButton;
    private readonly ToolStripButton italicButton;
    private readonly ToolStripButton underlineButton;
    private readonly ToolStripButton strikeoutButton;
    private readonly ToolStripButton alignLeftButton;
    private readonly ToolStripButton alignCenterButton;
    private readonly ToolStripButton alignRightButton;
    private readonly ToolStripComboBox fontBox;
    private readonly ToolStripComboBox sizeBox;
    private readonly HashSet<string> installedFonts;
    private readonly List<Color?> characterColorOverrides = new();
    private readonly List<double> characterWidthFactors = new();
    private float basePointSize;
    private bool loading;
    private bool dirty;
    private string trackedText = string.Empty;

    internal event EventHandler CommitRequested;
    internal event EventHandler CancelRequested;
    internal bool IsDirty => dirty;

    internal MTextEditorOverlay(MText mtext, float basePointSize)
    {
        // A null MText is refused here; every later method reads it without checking.
        this.mtext = mtext ?? throw new ArgumentNullException(nameof(mtext));
        // The display base size is held within 12 to 72pt. Every height conversion divides by it,
        // so it is never zero.
        this.basePointSize = Math.Clamp(basePointSize, 12f, 72f);
        installedFonts = new HashSet<string>(FontFamily.Families.Select(f => f.Name), StringComparer.OrdinalIgnoreCase);
        BackColor = Color.White;
        BorderStyle = BorderStyle.FixedSingle;
        TabStop = true;

        ToolStrip toolbar = new ToolStrip
        {
            GripStyle = ToolStripGripStyle.Hidden,
            Dock = DockStyle.Top,
            RenderMode = ToolStripRenderMode.System,
            TabStop = false,
        };
        ToolStripButton commitButton = MakeButton("OK", DialogText.Get("MTEXTを確定"), false);
        ToolStripButton cancelButton = MakeButton("X", DialogText.Get("編集をキャンセル"), false);
        boldButton = MakeButton("B", DialogText.Get("太字"), true);
        italicButton = MakeButton("I", DialogText.Get("斜体"), true);
        underlineButton = MakeButton("U", DialogText.Get("下線"), true);
        strikeoutButton = MakeButton("S", DialogText.Get("取り消し線"), true);
        alignLeftButton = MakeButton("L", DialogText.Get("左揃え"), true);
        alignCenterButton = MakeButton("C", DialogText.Get("中央揃え"), true);
        alignRightButton = MakeButton("R", DialogText.Get("右揃え"), true);

        fontBox = new ToolStripComboBox
        {
            AutoSize = false,
            Width = 150,
            DropDownStyle = ComboBoxStyle.DropDown,
        };
        foreach (string name in installedFonts.OrderBy(name => name))
        {
            fontBox.Items.Add(name);
        }
        fontBox.ToolTipText = DialogText.Get("フォント");

        sizeBox = new ToolStripComboBox
        {
            AutoSize = false,
            Width = 58,
            DropDownStyle = ComboBoxStyle.DropDown,
        };
        sizeBox.Items.AddRange(new object[] { "1", "1.5", "2", "2.5", "3", "4", "5", "6", "8", "10", "12", "16", "20" });
        sizeBox.ToolTipText = DialogText.Get("文字高さ (mm)");

        toolbar.Items.AddRange(new ToolStripItem[]
        {
            commitButton,
            cancelButton,
            new ToolStripSeparator(),
            fontBox,
            sizeBox,
            new ToolStripLabel("mm"),
            new ToolStripSeparator(),
            boldButton,
            italicButton,
            underlineButton,
            strikeoutButton,
            new ToolStripSeparator(),
            alignLeftButton,
            alignCenterButton,
            alignRightButton,
        });

        editor = new RichTextBox
        {
            Dock = DockStyle.Fill,
            BorderStyle = BorderStyle.None,
            AcceptsTab = true,
            DetectUrls = false,
            HideSelection = false,
            Multiline = true,
            WordWrap = true,
            BackColor = Color.White,
            ForeColor = Color.Black,
            ScrollBars = RichTextBoxScrollBars.Vertical
        };

        Controls.Add(editor);
        Controls.Add(toolbar);

        commitButton.Click += (_, _) => CommitRequested?.Invoke(this, EventArgs.Empty);
        cancelButton.Click += (_, _) => CancelRequested?.Invoke(this, EventArgs.Empty);
        boldButton.Click += (_, _) => ApplyStyle(FontStyle.Bold, boldButton.Checked);
        italicButton.Click += (_, _) => ApplyStyle(FontStyle.Italic, italicButton.Checked);
        underlineButton.Click += (_, _) => ApplyStyle(FontStyle.Underline, underlineButton.Checked);
        strikeoutButton.Click += (_, _) => ApplyStyle(FontStyle.Strikeout, strikeoutButton.Checked);
        alignLeftButton.Click += (_, _) => ApplyAlignment(HorizontalAlignment.Left);
        alignCenterButton.Click += (_, _) => ApplyAlignment(HorizontalAlignment.Center);
        alignRightButton.Click += (_, _) => ApplyAlignment(HorizontalAlignment.Right);
        fontBox.SelectedIndexChanged += (_, _) => ApplyFontFamily(fontBox.Text);
        fontBox.KeyDown += FontBoxKeyDown;
        sizeBox.SelectedIndexChanged += (_, _) => ApplyFontSize(sizeBox.Text);
        sizeBox.KeyDown += SizeBoxKeyDown;
        // Mono's RichTextBox reads SelectionFont over the length last selected by code (as the format setters select
        // again) also after the caret has moved on, and throws on a new line; the length is set again once nothing is selected.
        editor.SelectionChanged += (_, _) => { if (editor.SelectionLength == 0) editor.SelectionLength = 0; };
        // Every caret move refreshes the toolbar so it shows the format at the caret.
        editor.SelectionChanged += (_, _) => RefreshToolbar();
        editor.TextChanged += EditorTextChanged;
        editor.KeyDown += EditorKeyDown;
        LoadSpans();
    }

    /// <summary>
    /// Mono's RichTextBox drops the formats of the text it was given before it had a handle, so the spans
    /// are loaded again once the editor is created; unwrapped meanwhile, because it fails on the alignment of wrapped
    /// lines, and here it still has its default width. That text is cleared first: Mono has wrapped it with a dropped
    /// format left as an empty tag at a line's start, and unwrapping it throws in Mono's kerning cache.
    /// </summary>
    protected override void OnCreateControl()
    {
        base.OnCreateControl();
        editor.Clear();
        editor.WordWrap = false;
        LoadSpans();
        editor.WordWrap = true;
    }

    internal string BuildRawContent()
    {
        // The MText's font, bold and italic are passed as the base the spans are encoded against.
        return MText.EncodeEditorSpans(CaptureSpans(), mtext.Font, mtext.Bold, mtext.Italic);
    }

    internal void FocusEditor()
    {
        editor.Focus();
        editor.SelectAll();
    }

    /// <summary>
    /// Rebuilds the editor at a new base point size, kept within 12 to 72. Spans are captured
    /// first, so relative heights are kept. The selection and the dirty flag are restored, because
    /// rebuilding through PopulateEditor is not an edit by the user.
    /// </summary>
    internal void UpdateDisplayScale(float pointSize)
    {
        float normalized = Math.Clamp(pointSize, 12f, 72f);
        // Changes under 0.1pt are ignored, to skip a rebuild that would reset the caret for no
        // visible change.
        if (Math.Abs(normalized - basePointSize) < 0.1f)
        {
            return;
        }

        int selectionStart = editor.SelectionStart;
        int selectionLength = editor.SelectionLength;
        bool currentlyDirty = dirty;
        List<MText.EditorSpan> spans = CaptureSpans();

        loading = true;
        try
        {
            basePointSize = normalized;
            PopulateEditor(spans);
            selectionStart = Math.Min(selectionStart, editor.TextLength);
            selectionLength = Math.Min(selectionLength, editor.TextLength - selectionStart);
            editor.Select(selectionStart, selectionLength);
            dirty = currentlyDirty;
        }
        finally
        {
            loading = false;
        }

        RefreshToolbar();
    }

    private static ToolStripButton MakeButton(string text, string toolTip, bool checkOnClick)
    {
        return new ToolStripButton(text)
        {
            AutoSize = false,
            Width = 28,
            CheckOnClick = checkOnClick,
            ToolTipText = toolTip,
            DisplayStyle = ToolStripItemDisplayStyle.Text,
        };
    }

    private void LoadSpans()
    {
        loading = true;
        try
        {
            PopulateEditor(mtext.GetEditorSpans());
            editor.Select(0, 0);
            dirty = false;
        }
        finally
        {
            loading = false;
        }

        RefreshToolbar();
    }

    /// <summary>
    /// Clears and refills the editor from spans, adding one colour entry per appended character.
    /// trackedText is set last, so the next TextChanged diffs against the loaded text and not
    /// against empty text.
    /// </summary>
    private void PopulateEditor(IEnumerable<MText.EditorSpan> spans)
    {
        editor.Clear();
        characterColorOverrides.Clear();
        characterWidthFactors.Clear();
        editor.Font = CreateFont(ResolveFont(mtext.Font), basePointSize, BaseFontStyle());
        foreach (MText.EditorSpan span in spans)
        {
            string content = span.Text ?? string.Empty;
            int start = editor.TextLength;
            // Mono's RichTextBox leaves its caret in the format before the span just formatted and counts appended text
            // into it, which moves that span's format along. The caret is put at the start, so that AppendText moves it
            // to the end in the last format: put at the end by Select, it takes the format before a one-character span.
            editor.Select(0, 0);
            editor.AppendText(content);
            for (int i = 0; i < content.Length; i++)
            {
                characterColorOverrides.Add(span.Color);
                characterWidthFactors.Add(span.WidthFactor);
            }
            int length = editor.TextLength - start;
            // Empty spans add no text. They are skipped so nothing is selected with zero length
            // and no format is applied to it.
            if (length <= 0)
            {
                continue;
            }

            editor.Select(start, length);
            FontStyle style = FontStyle.Regular;
            if (span.Bold)
            {
                style |= FontStyle.Bold;
            }
            if (span.Italic)
            {
                style |= FontStyle.Italic;
            }
            if (span.Underline)
            {
                style |= FontStyle.Underline;
            }
            if (span.Strikeout)
            {
                style |= FontStyle.Strikeout;
            }
            editor.SelectionFont = CreateFont(
                ResolveFont(span.Font),
                Math.Clamp(basePointSize * (float)Math.Max(0.1, span.HeightFactor), 1f, 144f),
                style);
            editor.SelectionColor = span.Color ?? Color.Black;
            editor.SelectionAlignment = ToHorizontalAlignment(span.Alignment);
        }
        trackedText = editor.Text ?? string.Empty;
    }

    /// <summary>
    /// Reads the editor back one character at a time, then merges runs that share a format into
    /// spans. The selection is moved for each character, so the user's selection is put back in the
    /// finally block, clamped to the current length.
    /// </summary>
    private List<MText.EditorSpan> CaptureSpans()
    {
        var result = new List<MText.EditorSpan>();
        int originalStart = editor.SelectionStart;
        int originalLength = editor.SelectionLength;
        HorizontalAlignment alignment = HorizontalAlignment.Left;
        // Mono's RichTextBox reports the text's last character in the format of the one before it (its lookup is clamped
        // to the last line's last character but one), so a space stands after it while the text is read; appended with the
        // caret at the start, as in PopulateEditor, so that it does not move the last format along.
        int textLength = editor.TextLength;
        loading = true;
        editor.Select(0, 0);
        editor.AppendText(" ");
        try
        {
            for (int i = 0; i < textLength; i++)
            {
                bool lineEnd = editor.Text[i] == '\n';
                // Mono's RichTextBox reports a selected line end in the alignment of both paragraphs it joins (Left where
                // they differ), so a line end is read at the caret before it, in its own paragraph's alignment.
                editor.Select(i, lineEnd ? 0 : 1);
                // A paragraph's alignment is read at its first character, on its first line (StartsOnWrappedFirstParagraph).
                if (i == 0 || editor.Text[i - 1] == '\n')
                {
                    alignment = editor.SelectionAlignment;
                }
                // Mono's RichTextBox reports a line end in the format of the character before it, so a line end is read
                // in the text's own format.
                Font font = (lineEnd ? null : editor.SelectionFont) ?? editor.Font;
                var span = new MText.EditorSpan
                {
                    Text = editor.Text[i].ToString(),
                    Font = ExportFontName(font.Name),
                    Color = i < characterColorOverrides.Count ? characterColorOverrides[i] : null,
                    Bold = font.Bold,
                    Italic = font.Italic,
                    Underline = font.Underline,
                    Strikeout = font.Strikeout,
                    HeightFactor = Math.Max(0.1, font.SizeInPoints / basePointSize),
                    WidthFactor = i < characterWidthFactors.Count ? characterWidthFactors[i] : 1.0,
                    Alignment = FromHorizontalAlignment(alignment),
                };
                if (result.Count > 0 && SameFormat(result[^1], span))
                {
                    result[^1].Text += span.Text;
                }
                else
                {
                    result.Add(span);
                }
            }
        }
        finally
        {
            editor.Select(textLength, 1);
            editor.SelectedText = string.Empty;
            loading = false;
            editor.Select(Math.Min(originalStart, editor.TextLength), Math.Min(originalLength, editor.TextLength - Math.Min(originalStart, editor.TextLength)));
        }
        return result;
    }

    /// <summary>
    /// Edits made while loading are PopulateEditor's own appends. They must not be diffed or mark
    /// the editor as dirty.
    /// </summary>
    private void EditorTextChanged(object sender, EventArgs e)
    {
        if (loading)
        {
            return;
        }
        UpdateCharacterColorOverrides();
        dirty = true;
    }

    /// <summary>
    /// Keeps one colour override per character in step with the editor text, so colours set per
    /// character survive typing. Diffs the last seen text against the current text by longest
    /// common prefix and suffix, then swaps the changed middle. Example: "abcd" to "abXd" gives
    /// prefix 2, suffix 1, one removed and one inserted at index 2.
    /// </summary>
    private void UpdateCharacterColorOverrides()
    {
        string oldText = trackedText ?? string.Empty;
        string newText = editor.Text ?? string.Empty;
        if (oldText == newText)
        {
            return;
        }
        // If the list has drifted from the tracked text length, it is rebuilt as all null so the
        // index arithmetic below stays in range.
        if (characterColorOverrides.Count != oldText.Length)
        {
            characterColorOverrides.Clear();
            for (int i = 0; i < oldText.Length; i++)
            {
                characterColorOverrides.Add(null);
            }
        }
        if (characterWidthFactors.Count != oldText.Length)
        {
            characterWidthFactors.Clear();
            characterWidthFactors.AddRange(Enumerable.Repeat(1.0, oldText.Length));
        }

        int prefix = 0;
        int prefixLimit = Math.Min(oldText.Length, newText.Length);
        while (prefix < prefixLimit && oldText[prefix] == newText[prefix])
        {
            prefix++;
        }

        // The suffix is bounded by what is left after the prefix in both strings, so the two
        // matches never overlap. Example: "aa" to "aaa" gives prefix 2 and suffix 0, one character
        // inserted.
        int suffix = 0;
        while (suffix < oldText.Length - prefix
            && suffix < newText.Length - prefix
            && oldText[oldText.Length - suffix - 1] == newText[newText.Length - suffix - 1])
        {
            suffix++;
        }

        int removedCount = oldText.Length - prefix - suffix;
        int insertedCount = newText.Length - prefix - suffix;
        // Must run before RemoveRange, because the candidates include the characters about to be
        // removed.
        Color? inheritedColor = FindInheritedColorOverride(prefix, removedCount);
        double inheritedWidth = prefix > 0 ? characterWidthFactors[prefix - 1] : (prefix < characterWidthFactors.Count ? characterWidthFactors[prefix] : 1.0);
        if (removedCount > 0)
        {
            characterColorOverrides.RemoveRange(prefix, removedCount);
            characterWidthFactors.RemoveRange(prefix, removedCount);
        }
        if (insertedCount > 0)
        {
            characterColorOverrides.InsertRange(prefix, Enumerable.Repeat(inheritedColor, insertedCount));
            characterWidthFactors.InsertRange(prefix, Enumerable.Repeat(inheritedWidth, insertedCount));
        }
        trackedText = newText;
    }

    /// <summary>
    /// Picks the override that newly typed characters inherit. Removed characters come first, then
    /// the one before the change, then the one after. A candidate counts only if its colour matches
    /// the editor's current selection colour. Otherwise null is returned, so text typed in another
    /// colour gets no override.
    /// </summary>
    private Color? FindInheritedColorOverride(int changeStart, int removedCount)
    {
        Color currentColor = editor.SelectionColor;
        IEnumerable<int> candidateIndexes = Enumerable.Empty<int>();
        if (removedCount > 0)
        {
            candidateIndexes = candidateIndexes.Concat(Enumerable.Range(changeStart, removedCount));
        }
        if (changeStart > 0)
        {
            candidateIndexes = candidateIndexes.Append(changeStart - 1);
        }
        int afterIndex = changeStart + removedCount;
        if (afterIndex < characterColorOverrides.Count)
        {
            candidateIndexes = candidateIndexes.Append(afterIndex);
        }
        foreach (int index in candidateIndexes)
        {
            if (index < 0 || index >= characterColorOverrides.Count)
            {
                continue;
            }
            Color? candidate = characterColorOverrides[index];
            if (candidate is Color color && color.ToArgb() == currentColor.ToArgb())
            {
                return candidate;
            }
        }
        return null;
    }

    private bool SameFormat(MText.EditorSpan left, MText.EditorSpan right)
    {
        return string.Equals(left.Font, right.Font, StringComparison.OrdinalIgnoreCase)
            && left.Color == right.Color
            && left.Bold == right.Bold
            && left.Italic == right.Italic
            && left.Underline == right.Underline
            && left.Strikeout == right.Strikeout
            && Math.Abs(left.HeightFactor - right.HeightFactor) < 1e-6
            && Math.Abs(left.WidthFactor - right.WidthFactor) < 1e-6
            && left.Alignment == right.Alignment;
    }

    private void ApplyStyle(FontStyle flag, bool enabled)
    {
        int selectionStart = editor.SelectionStart;
        // Mono's RichTextBox counts each selected line end twice in SelectionLength (as CR LF), while Select and Text count
        // it once, so the selection's length in the text is that of the selected text.
        int selectionLength = editor.SelectedText.Length;
        // Each selected character keeps its own font and size: Mono's RichTextBox reports one font for a selection of
        // several (after SelectAll), so the fonts are read character by character, and each run of one font is set at once.
        if (selectionLength > 0)
        {
            string text = editor.Text;
            var fonts = new List<Font>();
            for (int i = selectionStart; i < selectionStart + selectionLength; i++)
            {
                // A line end goes with the character before it, as Mono's RichTextBox reports it in that format.
                if (text[i] == '\n' && fonts.Count > 0)
                {
                    fonts.Add(fonts[^1]);
                    continue;
                }
                editor.Select(i, text[i] == '\n' ? 0 : 1);
                fonts.Add(editor.SelectionFont ?? editor.Font);
            }
            for (int run = 0, next; run < fonts.Count; run = next)
            {
                for (next = run + 1; next < fonts.Count && fonts[next].Equals(fonts[run]); next++)
                {
                }
                editor.Select(selectionStart + run, next - run);
                FontStyle runStyle = enabled ? fonts[run].Style | flag : fonts[run].Style & ~flag;
                editor.SelectionFont = CreateFont(fonts[run].FontFamily.Name, fonts[run].SizeInPoints, runStyle);
            }
            editor.Select(selectionStart, selectionLength);
            dirty = true;
            editor.Focus();
            return;
        }
        Font font = editor.SelectionFont ?? editor.Font;
        FontStyle style = enabled ? font.Style | flag : font.Style & ~flag;
        editor.SelectionFont = CreateFont(font.FontFamily.Name, font.SizeInPoints, style);
        // Selected again: Mono's RichTextBox goes on reporting the font from before the change until then.
        editor.Select(editor.SelectionStart, editor.SelectionLength);
        dirty = true;
        editor.Focus();
    }

    private void ApplyFontFamily(string name)
    {
        if (loading || string.IsNullOrWhiteSpace(name))
        {
            return;
        }
        Font font = editor.SelectionFont ?? editor.Font;
        editor.SelectionFont = CreateFont(ResolveFont(name), font.SizeInPoints, font.Style);
        editor.Select(editor.SelectionStart, editor.SelectionLength);
        dirty = true;
        editor.Focus();
    }

    private void ApplyFontSize(string value)
    {
        if (loading || (!float.TryParse(value, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.CurrentCulture, out float drawingTextHeight) && !float.TryParse(value, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out drawingTextHeight)) || drawingTextHeight <= 0f)
        {
            return;
        }
        Font font = editor.SelectionFont ?? editor.Font;
        // Converts the height in millimetres typed by the user to editor points in proportion to
        // the MText's own height. Example: base 12pt, TextSize 2.5, input 5 gives 24pt. The 1e-9
        // floor avoids dividing by zero.
        float editorPointSize = basePointSize * drawingTextHeight / (float)Math.Max(mtext.TextSize, 1e-9);
        editor.SelectionFont = CreateFont(font.FontFamily.Name, Math.Clamp(editorPointSize, 1f, 144f), font.Style);
        editor.Select(editor.SelectionStart, editor.SelectionLength);
        dirty = true;
        editor.Focus();
    }

    private void ApplyAlignment(HorizontalAlignment alignment)
    {
        int start = editor.SelectionStart;
        int length = editor.SelectionLength;
        bool wrapped = StartsOnWrappedFirstParagraph();
        if (wrapped)
        {
            editor.Select(0, start + length);
        }
        editor.SelectionAlignment = alignment;
        dirty = true;
        editor.Focus();
        RefreshToolbar();
        if (wrapped)
        {
            editor.Select(start, length);
        }
    }

    /// <summary>
    /// Whether the selection starts on a wrapped line of the first paragraph, where Mono's RichTextBox throws on the
    /// alignment (it looks for a line before the first). There the alignment is read and set with the selection taken
    /// from the text's start, which covers the same paragraphs.
    /// </summary>
    private bool StartsOnWrappedFirstParagraph()
    {
        int start = editor.SelectionStart;
        return editor.GetLineFromCharIndex(start) > 0 && editor.Text.LastIndexOf('\n', start - 1) < 0;
    }

    /// <summary>
    /// Sets loading while it writes to the controls, so that changing the combo box text does not
    /// call ApplyFontFamily or ApplyFontSize back and restyle the selection.
    /// </summary>
    private void RefreshToolbar()
    {
        if (loading)
        {
            return;
        }
        Font font = editor.SelectionFont ?? editor.Font;
        loading = true;
        try
        {
            boldButton.Checked = font.Bold;
            italicButton.Checked = font.Italic;
            underlineButton.Checked = font.Underline;
            strikeoutButton.Checked = font.Strikeout;
            fontBox.Text = ExportFontName(font.Name);
            // This is the inverse of ApplyFontSize, so the size box shows the drawing height in
            // millimetres, not editor points.
            double drawingTextHeight = mtext.TextSize * font.SizeInPoints / basePointSize;
            sizeBox.Text = drawingTextHeight.ToString("0.###", System.Globalization.CultureInfo.CurrentCulture);
            // A selection on a wrapped line of the first paragraph leaves the buttons as they are: selected again to read
            // them, it would have its caret at its end, and the keys that extend it backwards would shrink it.
            int start = editor.SelectionStart;
            bool wrapped = StartsOnWrappedFirstParagraph();
            if (wrapped && editor.SelectionLength > 0)
            {
                return;
            }
            if (wrapped)
            {
                editor.Select(0, start);
            }
            HorizontalAlignment alignment = editor.SelectionAlignment;
            if (wrapped)
            {
                editor.Select(start, 0);
            }
            alignLeftButton.Checked = alignment == HorizontalAlignment.Left;
            alignCenterButton.Checked = alignment == HorizontalAlignment.Center;
            alignRightButton.Checked = alignment == HorizontalAlignment.Right;
        }
        finally
        {
            loading = false;
        }
    }

    private void EditorKeyDown(object sender, KeyEventArgs e)
    {
        if (e.KeyCode == Keys.Escape)
        {
            e.SuppressKeyPress = true;
            e.Handled = true;
            CancelRequested?.Invoke(this, EventArgs.Empty);
        }
        else if (e.KeyCode == Keys.Enter && e.Control)
        {
            e.SuppressKeyPress = true;
            e.Handled = true;
            CommitRequested?.Invoke(this, EventArgs.Empty);
        }
    }

    private void FontBoxKeyDown(object sender, KeyEventArgs e)
    {
        if (e.KeyCode != Keys.Enter)
        {
            return;
        }
        // Stops the Enter key press from going on as a key press once the text typed into the box
        // has been applied.
        e.SuppressKeyPress = true;
        ApplyFontFamily(fontBox.Text);
    }

    private void SizeBoxKeyDown(object sender, KeyEventArgs e)
    {
        if (e.KeyCode != Keys.Enter)
        {
            return;
        }
        e.SuppressKeyPress = true;
        ApplyFontSize(sizeBox.Text);
    }

    private FontStyle BaseFontStyle()
    {
        FontStyle style = FontStyle.Regular;
        if (mtext.Bold)
        {
            style |= FontStyle.Bold;
        }
        if (mtext.Italic)
        {
            style |= FontStyle.Italic;
        }
        if (mtext.Underline)
        {
            style |= FontStyle.Underline;
        }
        if (mtext.Strikeout)
        {
            style |= FontStyle.Strikeout;
        }
        return style;
    }

    /// <summary>
    /// If Font construction throws, the system message box family is used, so populating the editor
    /// never fails on one bad span.
    /// </summary>
    private Font CreateFont(string name, float size, FontStyle style)
    {
        try
        {
            return new Font(ResolveFont(name), size, style, GraphicsUnit.Point);
        }
        catch
        {
            return new Font(SystemFonts.MessageBoxFont.FontFamily, size, style, GraphicsUnit.Point);
        }
    }

    /// <summary>
    /// A font that is not installed falls back to the system message box font. A name ending in
    /// .shx is shown with Consolas.
    /// </summary>
    private string ResolveFont(string name)
    {
        if (!string.IsNullOrWhiteSpace(name) && installedFonts.Contains(name))
        {
            return name;
        }
        if (!string.IsNullOrWhiteSpace(name) && name.EndsWith(".shx", StringComparison.OrdinalIgnoreCase))
        {
            return "Consolas";
        }
        return SystemFonts.MessageBoxFont.FontFamily.Name;
    }

    /// <summary>
    /// Reverses the .shx mapping. Consolas is exported as the MText's .shx font name only when the
    /// MText itself uses a .shx font, so a real Consolas choice in other text is kept.
    /// </summary>
    private string ExportFontName(string editorFont)
    {
        if (!string.IsNullOrWhiteSpace(mtext.Font)
            && mtext.Font.EndsWith(".shx", StringComparison.OrdinalIgnoreCase)
            && string.Equals(editorFont, "Consolas", StringComparison.OrdinalIgnoreCase))
        {
            return mtext.Font;
        }
        return editorFont;
    }

    private static HorizontalAlignment ToHorizontalAlignment(MText.ParagraphAlignment value)
    {
        return value switch
        {
            MText.ParagraphAlignment.Center => HorizontalAlignment.Center,
            MText.ParagraphAlignment.Right => HorizontalAlignment.Right,
            _ => HorizontalAlignment.Left,
        };
    }

    private static MText.ParagraphAlignment FromHorizontalAlignment(HorizontalAlignment value)
    {
        return value switch
        {
            HorizontalAlignment.Center => MText.ParagraphAlignment.Center,
            HorizontalAlignment.Right => MText.ParagraphAlignment.Right,
            _ => MText.ParagraphAlignment.Left,
        };
    }
}
