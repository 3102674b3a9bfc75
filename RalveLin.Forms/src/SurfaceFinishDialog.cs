/*
 * Lets the user edit a surface finish symbol in a modal dialog with a live preview, working on a
 * clone so that the caller's object is written only when the user confirms. The static ShowDialog
 * entry builds the dialog, whose constructor fills the drop-down lists and then pushes the clone's
 * values into the controls. Each control edit runs one handler that copies every control back into
 * the clone, recomputes which controls are enabled and repaints the preview. The preview paint
 * reads only the clone. On OK, the controls are read once more and each field is copied into the
 * caller's object; on cancel nothing is written back.
 */
using System.Drawing.Drawing2D;

namespace RalveLin.Forms;

/// <summary>
/// 表面仕上げ記号編集ダイアログ
/// </summary>
public partial class SurfaceFinishDialog : Form
{
    /// <summary>
    /// Clone that the controls and the preview both read and write; the reference never changes,
    /// but its properties are changed in place.
    /// </summary>
    private readonly RalveLin.GeoObject.SurfaceFinishData workingData;
    /// <summary>
    /// True while LoadData fills the controls, so that the change events those assignments raise do
    /// not copy half-loaded control state back into workingData.
    /// </summary>
    private bool loading;

    /// <summary>
    /// Order matters: the lists must be filled before LoadData sets SelectedIndex, because setting
    /// an index on an empty combo box throws. A null source falls back to a new default instance.
    /// </summary>
    private SurfaceFinishDialog(RalveLin.GeoObject.SurfaceFinishData source)
    {
        InitializeComponent();

        workingData = source?.Clone() ?? new RalveLin.GeoObject.SurfaceFinishData();
        InitializeChoices();
        LoadData();
    }

    public static bool ShowDialog(IWin32Window owner, RalveLin.GeoObject.SurfaceFinishData data)
    {
        if (data is null)
        {
            throw new ArgumentNullException(nameof(data));
        }

        using SurfaceFinishDialog dialog = new(data);
        // The OK and Cancel buttons set DialogResult through their designer properties, so Enter
        // and Esc also end here.
        if (dialog.ShowDialog(owner) != DialogResult.OK)
        {
            return false;
        }

        // Reads the controls again so the copied values match exactly what the controls show when
        // the dialog closes.
        dialog.UpdateDataFromControls();
        // Copies into the existing object instead of replacing it, so holders of the caller's
        // reference see the edits.
        Copy(dialog.workingData, data);
        return true;
    }

    /// <summary>
    /// The position of each item is the contract. LoadData and UpdateDataFromControls cast indexes
    /// directly to and from the enums, and UpdateEnabledState tests indexes 1, 0 and 4, so
    /// reordering or inserting an item shifts all of these mappings.
    /// </summary>
    private void InitializeChoices()
    {
        standardComboBox.Items.AddRange(
        [
            RalveLin.UserInterface.DialogText.Get("現行JIS（ISO方式）"),
            RalveLin.UserInterface.DialogText.Get("旧JIS（三角記号）")
        ]);
        symbolComboBox.Items.AddRange(
        [
            RalveLin.UserInterface.DialogText.Get("基本記号"),
            RalveLin.UserInterface.DialogText.Get("除去加工を要する"),
            RalveLin.UserInterface.DialogText.Get("除去加工を禁ずる")
        ]);
        legacyGradeComboBox.Items.AddRange(
        [
            RalveLin.UserInterface.DialogText.Get("粗仕上げ"),
            RalveLin.UserInterface.DialogText.Get("並仕上げ"),
            RalveLin.UserInterface.DialogText.Get("上仕上げ"),
            RalveLin.UserInterface.DialogText.Get("鏡面仕上げ"),
            RalveLin.UserInterface.DialogText.Get("加工なし")
        ]);
        placementComboBox.Items.AddRange(
        [
            RalveLin.UserInterface.DialogText.Get("引出線付き"),
            RalveLin.UserInterface.DialogText.Get("記号を直接配置")
        ]);
        layDirectionComboBox.Items.AddRange(
        [
            RalveLin.UserInterface.DialogText.Get("指定なし"),
            RalveLin.UserInterface.DialogText.Get("= 平行"),
            RalveLin.UserInterface.DialogText.Get("⊥ 直角"),
            RalveLin.UserInterface.DialogText.Get("X 交差"),
            RalveLin.UserInterface.DialogText.Get("M 多方向"),
            RalveLin.UserInterface.DialogText.Get("C 同心円状"),
            RalveLin.UserInterface.DialogText.Get("R 放射状"),
            RalveLin.UserInterface.DialogText.Get("P 粒状")
        ]);
    }

    private void LoadData()
    {
        loading = true;
        standardComboBox.SelectedIndex = (int)workingData.Standard;
        symbolComboBox.SelectedIndex = (int)workingData.SymbolType;
        legacyGradeComboBox.SelectedIndex = (int)workingData.LegacyGrade;
        placementComboBox.SelectedIndex = (int)workingData.PlacementMode;
        requirementsCheckBox.Checked = workingData.HasRequirements;
        allAroundCheckBox.Checked = workingData.AllAround;
        parameterATextBox.Text = workingData.ParameterA;
        parameterBTextBox.Text = workingData.ParameterB;
        processingMethodTextBox.Text = workingData.ProcessingMethod;
        layDirectionComboBox.SelectedIndex = (int)workingData.LayDirection;
        machiningAllowanceTextBox.Text = workingData.MachiningAllowance;
        removalInstructionTextBox.Text = workingData.RemovalInstruction;
        // The value is clamped to the control's range because setting Value outside Minimum and
        // Maximum throws; for example, 0.05 becomes the designer minimum of 0.1.
        decimal scale = (decimal)RalveLin.GeoObject.SurfaceFinishData.NormalizeScale(workingData.SymbolScale);
        scaleNumericUpDown.Value = Math.Min(scaleNumericUpDown.Maximum, Math.Max(scaleNumericUpDown.Minimum, scale));
        // Cleared before UpdateEnabledState runs. In the legacy standard that method may uncheck
        // all-around, and the resulting event must reach AnyValueChanged so that workingData
        // records the change.
        loading = false;

        UpdateEnabledState();
        previewPictureBox.Invalidate();
    }
    /// <summary>
    /// Shared by every editable control. The data is updated first, then the enabled state, then
    /// the repaint, so the paint sees current values. It can re-enter itself when
    /// UpdateEnabledState unchecks all-around.
    /// </summary>
    private void AnyValueChanged(object sender, EventArgs e)
    {
        if (loading)
        {
            return;
        }

        UpdateDataFromControls();
        UpdateEnabledState();
        previewPictureBox.Invalidate();
    }

    private void UpdateDataFromControls()
    {
        // Math.Max maps a missing selection (-1) to the first enum value. Disabled controls are
        // still read, so hidden values survive a switch of standard.
        workingData.Standard = (RalveLin.GeoObject.SurfaceFinishStandard)Math.Max(0, standardComboBox.SelectedIndex);
        workingData.SymbolType = (RalveLin.GeoObject.SurfaceFinishSymbolType)Math.Max(0, symbolComboBox.SelectedIndex);
        workingData.LegacyGrade = (RalveLin.GeoObject.LegacySurfaceFinishGrade)Math.Max(0, legacyGradeComboBox.SelectedIndex);
        workingData.PlacementMode = (RalveLin.GeoObject.SurfaceFinishPlacementMode)Math.Max(0, placementComboBox.SelectedIndex);
        workingData.HasRequirements = requirementsCheckBox.Checked;
        workingData.AllAround = allAroundCheckBox.Checked;
        workingData.ParameterA = parameterATextBox.Text ?? string.Empty;
        workingData.ParameterB = parameterBTextBox.Text ?? string.Empty;
        workingData.ProcessingMethod = processingMethodTextBox.Text ?? string.Empty;
        workingData.LayDirection = (RalveLin.GeoObject.SurfaceLayDirection)Math.Max(0, layDirectionComboBox.SelectedIndex);
        workingData.MachiningAllowance = machiningAllowanceTextBox.Text ?? string.Empty;
        workingData.RemovalInstruction = removalInstructionTextBox.Text ?? string.Empty;
        workingData.SymbolScale = (double)scaleNumericUpDown.Value;
    }
    /// <summary>
    /// For example, legacy standard with requirements checked and grade index 4 leaves the
    /// processing method disabled but the removal instruction enabled.
    /// </summary>
    private void UpdateEnabledState()
    {
        bool old = standardComboBox.SelectedIndex == 1;
        bool detail = old && requirementsCheckBox.Checked;
        bool noGrade = old && legacyGradeComboBox.SelectedIndex == 4;
        bool basicSymbol = !old && symbolComboBox.SelectedIndex == 0;

        symbolComboBox.Enabled = !old;
        requirementsCheckBox.Enabled = true;
        allAroundCheckBox.Enabled = !old;
        // Forces all-around off in the legacy standard; this raises CheckedChanged, which writes
        // the change to the data.
        if (old && allAroundCheckBox.Checked)
        {
            allAroundCheckBox.Checked = false;
        }
        parameterATextBox.Enabled = !old;
        parameterBTextBox.Enabled = !old;
        layDirectionComboBox.Enabled = !old;
        machiningAllowanceTextBox.Enabled = !old;
        processingMethodTextBox.Enabled = !old || (detail && !noGrade);
        removalInstructionTextBox.Enabled = (!old && !basicSymbol) || detail;
        legacyGradeComboBox.Enabled = old;
    }

    private void previewPictureBox_Paint(object sender, PaintEventArgs e)
    {
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias;
        e.Graphics.Clear(Color.White);
        using Pen pen = new(Color.Black, 2.0f);
        using Font font = new(Font.FontFamily, 10.0f, FontStyle.Regular);
        // The preview clamps its scale to 0.45 through 2.2, independent of the stored value; at
        // scale 1, h is 30 px.
        float scale = (float)Math.Max(0.45, Math.Min(2.2, workingData.SymbolScale));
        float h = 30.0f * scale;
        bool leader = workingData.PlacementMode == RalveLin.GeoObject.SurfaceFinishPlacementMode.Leader;
        // With the 138 px box, the surface sits at y 114. A leader lifts the symbol vertex to y
        // 80; direct placement puts the vertex on the surface.
        float surfaceY = previewPictureBox.Height - 24.0f;
        PointF origin = leader
            ? new PointF(85.0f, previewPictureBox.Height - 58.0f)
            : new PointF(85.0f, surfaceY);

        DrawFinishSurfacePreview(e.Graphics, surfaceY);

        if (leader)
        {
            PointF tip = new(18.0f, surfaceY);
            PointF bend = new(52.0f, previewPictureBox.Height - 58.0f);
            PointF target = origin;
            if (workingData.Standard == RalveLin.GeoObject.SurfaceFinishStandard.Legacy)
            {
                // Ends the leader at the right end of the triangle row: (grade + 1) triangles of
                // 0.72h each plus 0.55h. For example, h 30 and grade index 1 give 59.7, so the
                // target is at x 144.7.
                float offset = workingData.LegacyGrade == RalveLin.GeoObject.LegacySurfaceFinishGrade.NoFinish
                    ? h * 1.55f
                    : h * (((int)workingData.LegacyGrade + 1) * 0.72f + 0.55f);
                target = new PointF(origin.X + offset, origin.Y);
            }

            e.Graphics.DrawLines(pen, new[] { tip, bend, target });
            DrawArrow(e.Graphics, pen, tip, bend);
        }

        // The legacy standard draws its own symbol, so everything below applies only to the
        // current standard.
        if (workingData.Standard == RalveLin.GeoObject.SurfaceFinishStandard.Legacy)
        {
            DrawLegacyPreview(e.Graphics, pen, font, origin, h);
            return;
        }

        // 1/√3 makes both arms 60° from horizontal, with the right arm twice as long; at h 30,
        // left is 17.3 px left of and 30 px above the vertex.
        float cos = 1.0f / (float)Math.Sqrt(3.0);
        PointF left = new(origin.X - h * cos, origin.Y - h);
        PointF right = new(origin.X + 2.0f * h * cos, origin.Y - 2.0f * h);
        e.Graphics.DrawLines(pen, new[] { left, origin, right });

        if (workingData.SymbolType == RalveLin.GeoObject.SurfaceFinishSymbolType.RemovalRequired)
        {
            // A bar from the short arm's end to the long arm at the same height closes the V into
            // a triangle.
            e.Graphics.DrawLine(pen, left, new PointF(origin.X + h * cos, origin.Y - h));
        }
        else if (workingData.SymbolType == RalveLin.GeoObject.SurfaceFinishSymbolType.RemovalProhibited)
        {
            // Circle of radius h/4, centred halfway up the short arm's height.
            float r = h * 0.25f;
            PointF center = new(origin.X, origin.Y - h * 0.5f);
            e.Graphics.DrawEllipse(pen, center.X - r, center.Y - r, r * 2.0f, r * 2.0f);
        }

        if (workingData.AllAround)
        {
            float r = h * 0.28f;
            e.Graphics.DrawEllipse(pen, right.X - r, right.Y - r, r * 2.0f, r * 2.0f);
        }

        // The removal instruction counts only for non-basic symbols, both here and in
        // HasRequirementText, matching the drawing below.
        bool hasText = workingData.HasRequirements || HasRequirementText();
        if (!hasText)
        {
            return;
        }

        float textRight = 0.0f;
        textRight = Math.Max(textRight, MeasurePreviewTextWidth(e.Graphics, font, workingData.ParameterA));
        textRight = Math.Max(textRight, MeasurePreviewTextWidth(e.Graphics, font, workingData.ParameterB));
        textRight = Math.Max(textRight, MeasurePreviewTextWidth(e.Graphics, font, workingData.ProcessingMethod));
        if (workingData.SymbolType != RalveLin.GeoObject.SurfaceFinishSymbolType.Basic)
        {
            textRight = Math.Max(textRight, MeasurePreviewTextWidth(e.Graphics, font, workingData.RemovalInstruction));
        }

        // The bar spans at least 1.15h, or the widest text plus its 0.5h start offset and a 0.15h
        // margin: h 30 with 60 px text gives 79.5. It stops 12 px short of the edge.
        float length = h * 1.15f;
        if (textRight > 0.0f)
        {
            length = Math.Max(length, h * 0.5f + textRight + h * 0.15f);
        }

        float horizontalEnd = Math.Min(previewPictureBox.Width - 12.0f, right.X + length);
        e.Graphics.DrawLine(pen, right, new PointF(horizontalEnd, right.Y));
        float posX = right.X + h * 0.5f;
        // One text row sits a font height above the vertex: ParameterB and the lay symbol to the
        // right, and the allowance right-aligned to the left, each offset symbolX from the vertex.
        float labelY = origin.Y - font.Height - 2.0f;
        float symbolX = h * cos * 0.5f + font.Size * 0.3f;
        DrawPreviewText(e.Graphics, font, workingData.ProcessingMethod, posX, right.Y - font.Height - 2.0f);
        DrawPreviewText(e.Graphics, font, workingData.ParameterA, posX, right.Y + 2.0f);
        DrawPreviewText(e.Graphics, font, workingData.ParameterB, posX, labelY);
        DrawPreviewText(e.Graphics, font, RalveLin.GeoObject.SurfaceFinishData.GetLaySymbol(workingData.LayDirection), origin.X + symbolX, labelY);
        DrawPreviewTextRight(e.Graphics, font, workingData.MachiningAllowance, origin.X - symbolX, labelY);
        if (workingData.SymbolType != RalveLin.GeoObject.SurfaceFinishSymbolType.Basic)
        {
            DrawPreviewText(e.Graphics, font, workingData.RemovalInstruction, right.X + h * 0.5f, right.Y + font.Height + 3.0f);
        }
    }
    private bool HasRequirementText()
    {
        return !string.IsNullOrWhiteSpace(workingData.ParameterA)
            || !string.IsNullOrWhiteSpace(workingData.ParameterB)
            || !string.IsNullOrWhiteSpace(workingData.ProcessingMethod)
            || workingData.LayDirection != RalveLin.GeoObject.SurfaceLayDirection.None
            || !string.IsNullOrWhiteSpace(workingData.MachiningAllowance)
            || (workingData.SymbolType != RalveLin.GeoObject.SurfaceFinishSymbolType.Basic
                && !string.IsNullOrWhiteSpace(workingData.RemovalInstruction));
    }

    /// <summary>
    /// Draws the surface line with slanted hatch strokes every 16 px, each running 12 px left and
    /// from 3 to 18 px below the line. The first stroke starts at 28 so its lower end stays at the
    /// 12 px margin.
    /// </summary>
    private void DrawFinishSurfacePreview(Graphics graphics, float surfaceY)
    {
        const float left = 12.0f;
        float right = previewPictureBox.Width - 12.0f;
        using Pen surface = new(Color.Black, 2.2f);
        using Pen machining = new(Color.Black, 1.35f);
        graphics.DrawLine(surface, left, surfaceY, right, surfaceY);
        for (float x = left + 16.0f; x <= right; x += 16.0f)
        {
            graphics.DrawLine(machining, new PointF(x, surfaceY + 3.0f), new PointF(x - 12.0f, surfaceY + 18.0f));
        }
    }

    private void DrawLegacyPreview(Graphics graphics, Pen pen, Font font, PointF origin, float h)
    {
        PointF previous = origin;
        float labelX = origin.X;
        if (workingData.LegacyGrade == RalveLin.GeoObject.LegacySurfaceFinishGrade.NoFinish)
        {
            // The no-finish mark is one sine period across 2h, amplitude 0.22h, drawn as 20
            // segments 1.05h above the origin.
            float barY = origin.Y - h * 1.05f;
            PointF p = new(origin.X - h, barY);
            for (int i = 1; i <= 20; i++)
            {
                float t = i / 20.0f;
                PointF c = new(origin.X - h + 2.0f * h * t, barY - (float)Math.Sin(t * Math.PI * 2.0) * h * 0.22f);
                graphics.DrawLine(pen, p, c);
                p = c;
            }

            labelX = origin.X;
            if (workingData.HasRequirements)
            {
                DrawPreviewTextCentered(graphics, font, workingData.RemovalInstruction, labelX, barY - h * 0.22f - font.Height - 2.0f);
            }
            return;
        }

        // Draws grade + 1 inverted equilateral triangles side by side; at h 30 each is 21.6 px
        // wide and about 18.7 px tall.
        int count = (int)workingData.LegacyGrade + 1;
        float spacing = h * 0.72f;
        float pyramidHeight = spacing * (float)Math.Sqrt(3.0) * 0.5f;
        for (int i = 0; i < count; i++)
        {
            float x = origin.X + i * spacing;
            graphics.DrawPolygon(pen, new[]
            {
                new PointF(x, origin.Y - pyramidHeight),
                new PointF(x + spacing * 0.5f, origin.Y),
                new PointF(x + spacing, origin.Y - pyramidHeight)
            });
        }

        // previous is the bottom vertex of the last triangle, and labelX is the centre of the row.
        previous = new PointF(origin.X + (count - 0.5f) * spacing, origin.Y);
        labelX = origin.X + count * spacing * 0.5f;
        if (!workingData.HasRequirements)
        {
            return;
        }

        // Rises at 60° from the last vertex, then runs 2.4h horizontally, clamped to the edge
        // margin.
        PointF first = new(previous.X + h * 1.05f, previous.Y - h * 1.05f * (float)Math.Sqrt(3.0));
        PointF target = new(Math.Min(previewPictureBox.Width - 12.0f, first.X + h * 2.4f), first.Y);
        graphics.DrawLines(pen, new[] { previous, first, target });
        DrawPreviewTextCentered(graphics, font, workingData.ProcessingMethod, first.X + (target.X - first.X) * 0.5f, first.Y - font.Height - 2.0f);
        DrawPreviewTextCentered(graphics, font, workingData.RemovalInstruction, labelX, origin.Y - spacing * (float)Math.Sqrt(3.0) * 0.5f - font.Height - 2.0f);
    }

    /// <summary>
    /// Barbs sit 10 px back along the tip-to-target line and 4 px to either side, using the
    /// perpendicular (-dy, dx). Lengths under 0.1 are skipped to avoid dividing by nearly zero.
    /// </summary>
    private static void DrawArrow(Graphics graphics, Pen pen, PointF tip, PointF target)
    {
        float dx = target.X - tip.X;
        float dy = target.Y - tip.Y;
        float length = (float)Math.Sqrt(dx * dx + dy * dy);
        if (length < 0.1f)
        {
            return;
        }

        dx /= length;
        dy /= length;
        PointF a = new(tip.X + dx * 10.0f - dy * 4.0f, tip.Y + dy * 10.0f + dx * 4.0f);
        PointF b = new(tip.X + dx * 10.0f + dy * 4.0f, tip.Y + dy * 10.0f - dx * 4.0f);
        graphics.DrawLines(pen, new[] { a, tip, b });
    }

    /// <summary>
    /// Null or whitespace-only values draw nothing; the others are trimmed.
    /// </summary>
    private static void DrawPreviewText(Graphics graphics, Font font, string value, float x, float y)
    {
        if (!string.IsNullOrWhiteSpace(value))
        {
            graphics.DrawString(value.Trim(), font, Brushes.Black, x, y);
        }
    }
    /// <summary>
    /// Empty values return 0 so they never widen the bar.
    /// </summary>
    private static float MeasurePreviewTextWidth(Graphics graphics, Font font, string value)
    {
        return string.IsNullOrWhiteSpace(value)
            ? 0.0f
            : graphics.MeasureString(value.Trim(), font).Width;
    }

    /// <summary>
    /// Measures the trimmed text and shifts it left by half its width.
    /// </summary>
    private static void DrawPreviewTextCentered(Graphics graphics, Font font, string value, float centerX, float y)
    {
        if (string.IsNullOrWhiteSpace(value))
        {
            return;
        }
        string text = value.Trim();
        float width = graphics.MeasureString(text, font).Width;
        graphics.DrawString(text, font, Brushes.Black, centerX - width * 0.5f, y);
    }

    /// <summary>
    /// Measures the trimmed text so that its right edge lands at rightX.
    /// </summary>
    private static void DrawPreviewTextRight(Graphics graphics, Font font, string value, float rightX, float y)
    {
        if (string.IsNullOrWhiteSpace(value))
        {
            return;
        }
        string text = value.Trim();
        float width = graphics.MeasureString(text, font).Width;
        graphics.DrawString(text, font, Brushes.Black, rightX - width, y);
    }

    /// <summary>
    /// Covers the same thirteen properties as LoadData and UpdateDataFromControls; a new editable
    /// field needs a line in all three.
    /// </summary>
    private static void Copy(RalveLin.GeoObject.SurfaceFinishData source, RalveLin.GeoObject.SurfaceFinishData target)
    {
        target.Standard = source.Standard;
        target.SymbolType = source.SymbolType;
        target.LegacyGrade = source.LegacyGrade;
        target.PlacementMode = source.PlacementMode;
        target.HasRequirements = source.HasRequirements;
        target.AllAround = source.AllAround;
        target.ParameterA = source.ParameterA;
        target.ParameterB = source.ParameterB;
        target.ProcessingMethod = source.ProcessingMethod;
        target.LayDirection = source.LayDirection;
        target.MachiningAllowance = source.MachiningAllowance;
        target.RemovalInstruction = source.RemovalInstruction;
        target.SymbolScale = source.SymbolScale;
    }
}
