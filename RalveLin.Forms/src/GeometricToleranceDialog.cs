/*
 * A modal WinForms dialog edits a geometric tolerance: one characteristic plus one or two rows,
 * each holding a tolerance value, a diameter prefix, a material-condition modifier and three datum
 * references. The static ShowDialog builds the dialog around a cloned working copy. The
 * constructor binds every owner-drawn combo box and then loads the copy into the controls. The OK
 * click writes the controls back into the copy, and only after an OK result does ShowDialog move
 * Characteristic and Rows onto the caller's object. Every combo item is painted as a small glyph
 * followed by its text through one generic drawing routine.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using RalveLin;
using RalveLin.GeoObject;
using RalveLin.UserInterface;

namespace RalveLin.Forms
{
    /// <summary>
    /// 幾何公差ダイアログを提供します。
    /// </summary>
    public partial class GeometricToleranceDialog : Form
    {
        /// <summary>
        /// Choices for the two prefix combo boxes; Diameter corresponds to a row's Diameter flag
        /// being true and None to false.
        /// </summary>
        private enum TolerancePrefix
        {
            None,
            Diameter
        }

        /// <summary>
        /// Holds the copy the dialog edits, so the caller's object stays untouched unless the user
        /// confirms with OK.
        /// </summary>
        private readonly GeometricToleranceData workingData;

        /// <summary>
        /// The order of these calls matters: the controls must exist before anything binds them,
        /// and the lists must be bound before LoadData sets SelectedValue, which only resolves
        /// against a bound ValueMember.
        /// </summary>
        private GeometricToleranceDialog(GeometricToleranceData source)
        {
            InitializeComponent();
            // A null source falls back to a new default object; ShowDialog never passes null, so
            // this only guards direct construction.
            workingData = source?.Clone() ?? new GeometricToleranceData();

            InitializeChoices();
            LoadData();
        }

        /// <summary>
        /// 幾何公差ダイアログを表示し、OKが押された場合のみ data を更新します。
        /// </summary>
        public static bool ShowDialog(IWin32Window owner, GeometricToleranceData data)
        {
            // The caller's object is written back after OK, so a null argument is rejected before
            // any UI appears.
            if (data == null)
                throw new ArgumentNullException(nameof(data));

            // The dialog is disposed when this block ends, so the results are read from
            // workingData inside it.
            using (var dialog = new GeometricToleranceDialog(data))
            {
                // Any result other than OK, such as the Cancel button, Esc through CancelButton or
                // the close box, returns false and leaves data as it was.
                if (dialog.ShowDialog(owner) != DialogResult.OK)
                    return false;

                // Only Characteristic and Rows are copied back; Rows receives the new array built
                // in okButton_Click.
                data.Characteristic = dialog.workingData.Characteristic;
                data.Rows = dialog.workingData.Rows;
                return true;
            }
        }

        /// <summary>
        /// Sets up the characteristic list of fourteen entries, the two prefix lists and the eight
        /// material-condition lists. The drop-down widths of 235, 128 and 205 are wider than the
        /// closed boxes so that icon and text fit in the open list.
        /// </summary>
        private void InitializeChoices()
        {
            ConfigureIconComboBox(characteristicComboBox, characteristicComboBox_DrawItem, 235);
            // Member names come from nameof on Choice, so renaming those properties keeps the
            // binding intact. They are set before DataSource so the list shows Text and
            // SelectedValue yields Value from the first binding onward.
            characteristicComboBox.DisplayMember = nameof(Choice<GeometricCharacteristic>.Text);
            characteristicComboBox.ValueMember = nameof(Choice<GeometricCharacteristic>.Value);
            characteristicComboBox.DataSource = new List<Choice<GeometricCharacteristic>>
            {
                new Choice<GeometricCharacteristic>(GeometricCharacteristic.Straightness, DialogText.Get("真直度")),
                new Choice<GeometricCharacteristic>(GeometricCharacteristic.Flatness, DialogText.Get("平面度")),
                new Choice<GeometricCharacteristic>(GeometricCharacteristic.Circularity, DialogText.Get("真円度")),
                new Choice<GeometricCharacteristic>(GeometricCharacteristic.Cylindricity, DialogText.Get("円筒度")),
                new Choice<GeometricCharacteristic>(GeometricCharacteristic.ProfileOfLine, DialogText.Get("線の輪郭度")),
                new Choice<GeometricCharacteristic>(GeometricCharacteristic.ProfileOfSurface, DialogText.Get("面の輪郭度")),
                new Choice<GeometricCharacteristic>(GeometricCharacteristic.Angularity, DialogText.Get("傾斜度")),
                new Choice<GeometricCharacteristic>(GeometricCharacteristic.Perpendicularity, DialogText.Get("直角度")),
                new Choice<GeometricCharacteristic>(GeometricCharacteristic.Parallelism, DialogText.Get("平行度")),
                new Choice<GeometricCharacteristic>(GeometricCharacteristic.Position, DialogText.Get("位置度")),
                new Choice<GeometricCharacteristic>(GeometricCharacteristic.Concentricity, DialogText.Get("同軸度・同心度")),
                new Choice<GeometricCharacteristic>(GeometricCharacteristic.Symmetry, DialogText.Get("対称度")),
                new Choice<GeometricCharacteristic>(GeometricCharacteristic.CircularRunout, DialogText.Get("円周振れ")),
                new Choice<GeometricCharacteristic>(GeometricCharacteristic.TotalRunout, DialogText.Get("全振れ"))
            };

            // Each call creates its own list; combo boxes bound to one shared list instance would
            // share a CurrencyManager and move their selections together.
            BindTolerancePrefixes(tolerancePrefix1ComboBox);
            BindTolerancePrefixes(tolerancePrefix2ComboBox);

            BindMaterialConditions(toleranceModifier1ComboBox);
            BindMaterialConditions(datumModifier11ComboBox);
            BindMaterialConditions(datumModifier12ComboBox);
            BindMaterialConditions(datumModifier13ComboBox);

            BindMaterialConditions(toleranceModifier2ComboBox);
            BindMaterialConditions(datumModifier21ComboBox);
            BindMaterialConditions(datumModifier22ComboBox);
            BindMaterialConditions(datumModifier23ComboBox);
        }

        /// <summary>
        /// Binds a prefix combo to None and Diameter with the prefix glyph painter.
        /// </summary>
        private static void BindTolerancePrefixes(ComboBox comboBox)
        {
            ConfigureIconComboBox(comboBox, tolerancePrefixComboBox_DrawItem, 128);
            comboBox.DisplayMember = nameof(Choice<TolerancePrefix>.Text);
            comboBox.ValueMember = nameof(Choice<TolerancePrefix>.Value);
            comboBox.DataSource = new List<Choice<TolerancePrefix>>
            {
                new Choice<TolerancePrefix>(TolerancePrefix.None, DialogText.Get("なし")),
                new Choice<TolerancePrefix>(TolerancePrefix.Diameter, DialogText.Get("直径記号"))
            };
        }

        /// <summary>
        /// Binds a modifier combo to four conditions in the order None, MMC, LMC, RFS, painted with
        /// the material-condition glyph.
        /// </summary>
        private static void BindMaterialConditions(ComboBox comboBox)
        {
            ConfigureIconComboBox(comboBox, materialConditionComboBox_DrawItem, 205);
            comboBox.DisplayMember = nameof(Choice<MaterialCondition>.Text);
            comboBox.ValueMember = nameof(Choice<MaterialCondition>.Value);
            comboBox.DataSource = new List<Choice<MaterialCondition>>
            {
                new Choice<MaterialCondition>(MaterialCondition.None, DialogText.Get("なし")),
                new Choice<MaterialCondition>(MaterialCondition.MMC, DialogText.Get("MMC (最大実体)")),
                new Choice<MaterialCondition>(MaterialCondition.LMC, DialogText.Get("LMC (最小実体)")),
                new Choice<MaterialCondition>(MaterialCondition.RFS, DialogText.Get("RFS (実体公差方式なし)"))
            };
        }

        /// <summary>
        /// OwnerDrawFixed gives every item the same height of 24 and leaves all painting to the
        /// DrawItem handler.
        /// </summary>
        private static void ConfigureIconComboBox(ComboBox comboBox, DrawItemEventHandler drawItemHandler, int dropDownWidth)
        {
            comboBox.DrawMode = DrawMode.OwnerDrawFixed;
            comboBox.ItemHeight = 24;
            comboBox.DropDownWidth = dropDownWidth;
            comboBox.DrawItem += drawItemHandler;
        }

        /// <summary>
        /// Assumes Rows has at least one element. A second row is shown only when there are two or
        /// more rows, and any rows past the second are not loaded.
        /// </summary>
        private void LoadData()
        {
            characteristicComboBox.SelectedValue = workingData.Characteristic;

            GeometricToleranceRow[] rows = workingData.Rows;
            LoadRow(
                rows[0],
                tolerance1TextBox,
                tolerancePrefix1ComboBox,
                toleranceModifier1ComboBox,
                datum11TextBox,
                datumModifier11ComboBox,
                datum12TextBox,
                datumModifier12ComboBox,
                datum13TextBox,
                datumModifier13ComboBox);

            // Setting Checked raises CheckedChanged only when the value actually changes, for
            // example false to true.
            secondRowCheckBox.Checked = rows.Length > 1;
            if (rows.Length > 1)
            {
                LoadRow(
                    rows[1],
                    tolerance2TextBox,
                    tolerancePrefix2ComboBox,
                    toleranceModifier2ComboBox,
                    datum21TextBox,
                    datumModifier21ComboBox,
                    datum22TextBox,
                    datumModifier22ComboBox,
                    datum23TextBox,
                    datumModifier23ComboBox);
            }

            // Called explicitly because a checkbox that stays false raises no event, and the group
            // box must still match its state.
            UpdateSecondRowEnabled();
        }

        /// <summary>
        /// Fills one row of controls, indexing the row's first three datum references. A null
        /// tolerance or identifier is shown as an empty text box.
        /// </summary>
        private static void LoadRow(
            GeometricToleranceRow row,
            TextBox toleranceTextBox,
            ComboBox tolerancePrefixComboBox,
            ComboBox toleranceModifierComboBox,
            TextBox datum1TextBox,
            ComboBox datumModifier1ComboBox,
            TextBox datum2TextBox,
            ComboBox datumModifier2ComboBox,
            TextBox datum3TextBox,
            ComboBox datumModifier3ComboBox)
        {
            toleranceTextBox.Text = row.Tolerance ?? string.Empty;
            // The boolean Diameter flag is mapped onto the prefix enum the combo is bound to.
            tolerancePrefixComboBox.SelectedValue = row.Diameter ? TolerancePrefix.Diameter : TolerancePrefix.None;
            toleranceModifierComboBox.SelectedValue = row.Modifier;

            GeometricToleranceDatumReference[] references = row.DatumReferences;
            datum1TextBox.Text = references[0].Identifier ?? string.Empty;
            datumModifier1ComboBox.SelectedValue = references[0].Modifier;

            datum2TextBox.Text = references[1].Identifier ?? string.Empty;
            datumModifier2ComboBox.SelectedValue = references[1].Modifier;

            datum3TextBox.Text = references[2].Identifier ?? string.Empty;
            datumModifier3ComboBox.SelectedValue = references[2].Modifier;
        }

        /// <summary>
        /// okButton has no DialogResult of its own, so this handler sets it after rebuilding the
        /// rows. The original rows are passed along so datum ids can carry over into the new rows.
        /// </summary>
        private void okButton_Click(object sender, EventArgs e)
        {
            // When nothing is selected, SelectedValue is null, the pattern fails and the previous
            // characteristic is kept.
            if (characteristicComboBox.SelectedValue is GeometricCharacteristic characteristic)
            {
                workingData.Characteristic = characteristic;
            }

            // Captured before the Rows assignment below replaces the array with the new one.
            GeometricToleranceRow[] originalRows = workingData.Rows;
            var rows = new List<GeometricToleranceRow>
            {
                ReadRow(
                    tolerance1TextBox,
                    tolerancePrefix1ComboBox,
                    toleranceModifier1ComboBox,
                    datum11TextBox,
                    datumModifier11ComboBox,
                    datum12TextBox,
                    datumModifier12ComboBox,
                    datum13TextBox,
                    datumModifier13ComboBox,
                    originalRows.Length > 0 ? originalRows[0] : null)
            };

            // With the box unchecked, the result has only one row even if the source had two; the
            // text left in the second-row controls is discarded.
            if (secondRowCheckBox.Checked)
            {
                rows.Add(ReadRow(
                    tolerance2TextBox,
                    tolerancePrefix2ComboBox,
                    toleranceModifier2ComboBox,
                    datum21TextBox,
                    datumModifier21ComboBox,
                    datum22TextBox,
                    datumModifier22ComboBox,
                    datum23TextBox,
                    datumModifier23ComboBox,
                    originalRows.Length > 1 ? originalRows[1] : null));
            }

            // Replaces the whole array instead of editing the original rows in place.
            workingData.Rows = rows.ToArray();

            // Setting DialogResult on a modal form already ends ShowDialog, and Close follows it.
            DialogResult = DialogResult.OK;
            Close();
        }

        /// <summary>
        /// Builds a fresh row from one set of controls. The tolerance text is trimmed, and when
        /// there is no original row an empty reference array is used, so every datum id becomes
        /// Guid.Empty.
        /// </summary>
        private static GeometricToleranceRow ReadRow(
            TextBox toleranceTextBox,
            ComboBox tolerancePrefixComboBox,
            ComboBox toleranceModifierComboBox,
            TextBox datum1TextBox,
            ComboBox datumModifier1ComboBox,
            TextBox datum2TextBox,
            ComboBox datumModifier2ComboBox,
            TextBox datum3TextBox,
            ComboBox datumModifier3ComboBox,
            GeometricToleranceRow originalRow)
        {
            // Each index below is bounds-checked, so an original row with fewer than three
            // references supplies null for the missing slots.
            GeometricToleranceDatumReference[] originalReferences = originalRow?.DatumReferences
                ?? Array.Empty<GeometricToleranceDatumReference>();

            var row = new GeometricToleranceRow
            {
                Tolerance = toleranceTextBox.Text.Trim(),
                Diameter = SelectedTolerancePrefix(tolerancePrefixComboBox) == TolerancePrefix.Diameter,
                Modifier = SelectedMaterialCondition(toleranceModifierComboBox),
                DatumReferences = new[]
                {
                    NewDatumReference(datum1TextBox, datumModifier1ComboBox, originalReferences.Length > 0 ? originalReferences[0] : null),
                    NewDatumReference(datum2TextBox, datumModifier2ComboBox, originalReferences.Length > 1 ? originalReferences[1] : null),
                    NewDatumReference(datum3TextBox, datumModifier3ComboBox, originalReferences.Length > 2 ? originalReferences[2] : null)
                }
            };

            return row;
        }

        /// <summary>
        /// The identifier is trimmed and upper-cased. The old DatumId is kept only when the new
        /// text matches the old identifier, ignoring case and surrounding spaces. Example: an
        /// original " a " typed as "a" becomes "A", which matches "a", so the id is kept; typing
        /// "B" yields Guid.Empty. Empty text against a null original identifier compares "" with
        /// null, which is false, so the result is Guid.Empty.
        /// </summary>
        private static GeometricToleranceDatumReference NewDatumReference(
            TextBox textBox,
            ComboBox comboBox,
            GeometricToleranceDatumReference originalReference)
        {
            string identifier = textBox.Text.Trim().ToUpperInvariant();

            return new GeometricToleranceDatumReference
            {
                DatumId = originalReference != null &&
                    string.Equals(identifier, originalReference.Identifier?.Trim(), StringComparison.OrdinalIgnoreCase)
                    ? originalReference.DatumId
                    : Guid.Empty,
                Identifier = identifier,
                Modifier = SelectedMaterialCondition(comboBox)
            };
        }

        /// <summary>
        /// Falls back to None when no item is selected.
        /// </summary>
        private static MaterialCondition SelectedMaterialCondition(ComboBox comboBox)
        {
            return comboBox.SelectedValue is MaterialCondition condition
                ? condition
                : MaterialCondition.None;
        }

        /// <summary>
        /// Falls back to None when no item is selected.
        /// </summary>
        private static TolerancePrefix SelectedTolerancePrefix(ComboBox comboBox)
        {
            return comboBox.SelectedValue is TolerancePrefix prefix
                ? prefix
                : TolerancePrefix.None;
        }

        /// <summary>
        /// Each of these three handlers only pairs the shared item painter with the glyph routine
        /// for its type.
        /// </summary>
        private static void characteristicComboBox_DrawItem(object sender, DrawItemEventArgs e)
        {
            DrawChoiceItem<GeometricCharacteristic>(sender, e, DrawCharacteristicGlyph);
        }

        private static void tolerancePrefixComboBox_DrawItem(object sender, DrawItemEventArgs e)
        {
            DrawChoiceItem<TolerancePrefix>(sender, e, DrawTolerancePrefixGlyph);
        }

        private static void materialConditionComboBox_DrawItem(object sender, DrawItemEventArgs e)
        {
            DrawChoiceItem<MaterialCondition>(sender, e, DrawMaterialConditionGlyph);
        }

        /// <summary>
        /// Paints one item as glyph plus text. An index of -1, as for the closed box, falls back to
        /// SelectedItem; if that is not a Choice, only the background is drawn.
        /// </summary>
        private static void DrawChoiceItem<T>(object sender, DrawItemEventArgs e, Action<Graphics, Rectangle, Color, T> drawGlyph)
        {
            if (!(sender is ComboBox comboBox))
                return;

            object item = e.Index >= 0 && e.Index < comboBox.Items.Count
                ? comboBox.Items[e.Index]
                : comboBox.SelectedItem;

            e.DrawBackground();

            if (!(item is Choice<T> choice))
                return;

            // Clamps the icon to 14 to 22 pixels. With ItemHeight 24: 24 - 4 = 20, drawn at Left +
            // 4 and Top + (24 - 20) / 2 = Top + 2.
            int iconSize = Math.Max(14, Math.Min(22, e.Bounds.Height - 4));
            var iconBounds = new Rectangle(
                e.Bounds.Left + 4,
                e.Bounds.Top + (e.Bounds.Height - iconSize) / 2,
                iconSize,
                iconSize);

            // The Graphics object belongs to the combo's paint pass, so its smoothing mode is
            // restored in finally even if a glyph routine throws.
            SmoothingMode oldSmoothing = e.Graphics.SmoothingMode;
            try
            {
                e.Graphics.SmoothingMode = SmoothingMode.AntiAlias;
                drawGlyph(e.Graphics, iconBounds, e.ForeColor, choice.Value);
            }
            finally
            {
                e.Graphics.SmoothingMode = oldSmoothing;
            }

            // For bounds 0 to 192 with a 20 px icon: icon right edge 24, text starts at 30 with
            // width 192 - 24 - 8 = 160, clamped at 0 for narrow items.
            var textBounds = new Rectangle(
                iconBounds.Right + 6,
                e.Bounds.Top,
                Math.Max(0, e.Bounds.Right - iconBounds.Right - 8),
                e.Bounds.Height);
            // NoPrefix keeps an ampersand literal instead of treating it as a mnemonic, and
            // EndEllipsis truncates long entries such as the RFS text.
            TextRenderer.DrawText(
                e.Graphics,
                choice.Text,
                e.Font ?? comboBox.Font,
                textBounds,
                e.ForeColor,
                TextFormatFlags.Left | TextFormatFlags.VerticalCenter | TextFormatFlags.SingleLine | TextFormatFlags.NoPrefix | TextFormatFlags.EndEllipsis);

            // Drawn last so the focus cue sits over both the glyph and the text.
            e.DrawFocusRectangle();
        }

        /// <summary>
        /// Insets the icon by 2.5 px per side, so a 20 px icon gives a 15 by 15 area. Every shape
        /// is placed relative to its edges and centre, and any value not listed draws nothing.
        /// </summary>
        private static void DrawCharacteristicGlyph(
            Graphics graphics,
            Rectangle bounds,
            Color color,
            GeometricCharacteristic characteristic)
        {
            RectangleF area = RectangleF.Inflate(bounds, -2.5f, -2.5f);
            using Pen pen = new Pen(color, 1.5f)
            {
                StartCap = LineCap.Round,
                EndCap = LineCap.Round,
                LineJoin = LineJoin.Round
            };

            float left = area.Left;
            float right = area.Right;
            float top = area.Top;
            float bottom = area.Bottom;
            float midX = area.Left + area.Width / 2f;
            float midY = area.Top + area.Height / 2f;

            switch (characteristic)
            {
                case GeometricCharacteristic.Straightness:
                    graphics.DrawLine(pen, left, midY, right, midY);
                    break;

                case GeometricCharacteristic.Flatness:
                    graphics.DrawPolygon(pen, new[]
                    {
                        new PointF(left + 2f, bottom - 3f),
                        new PointF(left + 6f, top + 3f),
                        new PointF(right - 2f, top + 3f),
                        new PointF(right - 6f, bottom - 3f)
                    });
                    break;

                case GeometricCharacteristic.Circularity:
                    graphics.DrawEllipse(pen, area);
                    break;

                case GeometricCharacteristic.Cylindricity:
                    graphics.DrawEllipse(pen, midX - area.Width * 0.28f, top + 1f, area.Width * 0.56f, area.Height - 2f);
                    graphics.DrawLine(pen, left, top + 2f, right, top + 2f);
                    graphics.DrawLine(pen, left, bottom - 2f, right, bottom - 2f);
                    break;

                case GeometricCharacteristic.ProfileOfLine:
                    graphics.DrawArc(pen, left + 1f, top + 4f, area.Width - 2f, area.Height, 200f, 140f);
                    break;

                case GeometricCharacteristic.ProfileOfSurface:
                    graphics.DrawArc(pen, left + 1f, top + 2f, area.Width - 2f, area.Height, 200f, 140f);
                    graphics.DrawLine(pen, left + 2f, bottom - 2f, right - 2f, bottom - 2f);
                    break;

                case GeometricCharacteristic.Angularity:
                    graphics.DrawLine(pen, left + 1f, bottom - 2f, right - 1f, bottom - 2f);
                    graphics.DrawLine(pen, left + 5f, bottom - 2f, right - 3f, top + 2f);
                    break;

                case GeometricCharacteristic.Perpendicularity:
                    graphics.DrawLine(pen, left + 1f, bottom - 2f, right - 1f, bottom - 2f);
                    graphics.DrawLine(pen, midX, top + 1f, midX, bottom - 2f);
                    break;

                case GeometricCharacteristic.Parallelism:
                    graphics.DrawLine(pen, left + 4f, bottom - 1f, midX + 1f, top + 1f);
                    graphics.DrawLine(pen, midX - 1f, bottom - 1f, right - 4f, top + 1f);
                    break;

                // The ring is a fixed 10 px wide and does not scale with the area.
                case GeometricCharacteristic.Position:
                    graphics.DrawEllipse(pen, midX - 5f, midY - 5f, 10f, 10f);
                    graphics.DrawLine(pen, midX, top, midX, bottom);
                    graphics.DrawLine(pen, left, midY, right, midY);
                    break;

                case GeometricCharacteristic.Concentricity:
                    graphics.DrawEllipse(pen, area);
                    graphics.DrawEllipse(pen, midX - 4f, midY - 4f, 8f, 8f);
                    break;

                case GeometricCharacteristic.Symmetry:
                    graphics.DrawLine(pen, left + 1f, midY - 5f, right - 1f, midY - 5f);
                    graphics.DrawLine(pen, left + 1f, midY, right - 1f, midY);
                    graphics.DrawLine(pen, left + 1f, midY + 5f, right - 1f, midY + 5f);
                    break;

                // Passes a zero offset, so the arrow runs from the area's bottom-left to its
                // top-right.
                case GeometricCharacteristic.CircularRunout:
                    DrawRunoutArrow(graphics, pen, area, 0f);
                    break;

                case GeometricCharacteristic.TotalRunout:
                    DrawTotalRunout(graphics, pen, area);
                    break;
            }
        }

        /// <summary>
        /// Converts the area into start and end points, shifting both vertically by yOffset.
        /// </summary>
        private static void DrawRunoutArrow(Graphics graphics, Pen pen, RectangleF bounds, float yOffset)
        {
            var start = new PointF(bounds.Left + 2f, bounds.Bottom - 3f + yOffset);
            var end = new PointF(bounds.Right - 3f, bounds.Top + 3f + yOffset);
            DrawRunoutArrow(graphics, pen, start, end);
        }

        /// <summary>
        /// Width 15 gives 15 × 0.28 = 4.2, raised to the minimum of 5. A base segment of that span
        /// is drawn, and two parallel arrows rise from its ends to points the same span apart at
        /// the top right.
        /// </summary>
        private static void DrawTotalRunout(Graphics graphics, Pen pen, RectangleF bounds)
        {
            float span = Math.Max(5f, bounds.Width * 0.28f);
            var start1 = new PointF(bounds.Left + 2f, bounds.Bottom - 3f);
            var end1 = new PointF(start1.X + span, start1.Y);
            var start2 = new PointF(bounds.Right - 3f - span, bounds.Top + 3f);
            var end2 = new PointF(bounds.Right - 3f, bounds.Top + 3f);

            graphics.DrawLine(pen, start1, end1);
            DrawRunoutArrow(graphics, pen, start1, start2);
            DrawRunoutArrow(graphics, pen, end1, end2);
        }

        /// <summary>
        /// The two head strokes go 6 px left and 6 px down from the tip, which suits an up-right
        /// arrow.
        /// </summary>
        private static void DrawRunoutArrow(Graphics graphics, Pen pen, PointF start, PointF end)
        {
            graphics.DrawLine(pen, start, end);
            graphics.DrawLine(pen, end, new PointF(end.X - 6f, end.Y + 1f));
            graphics.DrawLine(pen, end, new PointF(end.X - 1f, end.Y + 6f));
        }

        /// <summary>
        /// None draws a filled square of max(6, width / 2), so a 20 px icon gives a 10 px square
        /// offset by 5. Diameter draws a circle inset 4 px with a slash that overshoots its box by
        /// 1 px at both ends.
        /// </summary>
        private static void DrawTolerancePrefixGlyph(Graphics graphics, Rectangle bounds, Color color, TolerancePrefix prefix)
        {
            using Pen pen = new Pen(color, 1.5f);
            using SolidBrush brush = new SolidBrush(color);

            if (prefix == TolerancePrefix.None)
            {
                int size = Math.Max(6, bounds.Width / 2);
                graphics.FillRectangle(
                    brush,
                    bounds.Left + (bounds.Width - size) / 2,
                    bounds.Top + (bounds.Height - size) / 2,
                    size,
                    size);
            }
            else
            {
                RectangleF circle = RectangleF.Inflate(bounds, -4f, -4f);
                graphics.DrawEllipse(pen, circle);
                graphics.DrawLine(
                    pen,
                    circle.Left - 1f,
                    circle.Bottom + 1f,
                    circle.Right + 1f,
                    circle.Top - 1f);
            }
        }

        /// <summary>
        /// Conditions other than None get a circle inset 2.5 px with a centred letter; a 15 px
        /// circle gives a font of max(8, 15 × 0.62 = 9.3) pixels.
        /// </summary>
        private static void DrawMaterialConditionGlyph(
            Graphics graphics,
            Rectangle bounds,
            Color color,
            MaterialCondition condition)
        {
            using Pen pen = new Pen(color, 1.4f);
            using SolidBrush brush = new SolidBrush(color);

            if (condition == MaterialCondition.None)
            {
                int size = Math.Max(6, bounds.Width / 2);
                graphics.FillRectangle(
                    brush,
                    bounds.Left + (bounds.Width - size) / 2,
                    bounds.Top + (bounds.Height - size) / 2,
                    size,
                    size);
                // Returns early so None gets only the square, with no circle or letter.
                return;
            }

            RectangleF circle = RectangleF.Inflate(bounds, -2.5f, -2.5f);
            graphics.DrawEllipse(pen, circle);

            // Any value outside the three listed draws an empty circle.
            string letter = condition switch
            {
                MaterialCondition.MMC => "M",
                MaterialCondition.LMC => "L",
                MaterialCondition.RFS => "S",
                _ => string.Empty
            };

            using Font font = new Font(
                FontFamily.GenericSansSerif,
                Math.Max(8f, circle.Height * 0.62f),
                FontStyle.Regular,
                GraphicsUnit.Pixel);

            using StringFormat stringFormat = new StringFormat
            {
                Alignment = StringAlignment.Center,
                LineAlignment = StringAlignment.Center
            };

            graphics.DrawString(letter, font, brush, circle, stringFormat);
        }

        /// <summary>
        /// Keeps the second row's group box in step with the checkbox whenever the user toggles it.
        /// </summary>
        private void secondRowCheckBox_CheckedChanged(object sender, EventArgs e)
        {
            UpdateSecondRowEnabled();
        }

        /// <summary>
        /// Disabling the group box disables every control inside it; their values are kept but are
        /// ignored on OK while the box is unchecked.
        /// </summary>
        private void UpdateSecondRowEnabled()
        {
            secondRowGroupBox.Enabled = secondRowCheckBox.Checked;
        }

        /// <summary>
        /// An immutable value and text pair used as a list item. ValueMember binds to Value, and
        /// the painter reads both Value and Text.
        /// </summary>
        private sealed class Choice<T>
        {
            public Choice(T value, string text)
            {
                Value = value;
                Text = text;
            }

            public T Value { get; }
            public string Text { get; }

            /// <summary>
            /// Returns Text, so anything that formats the item as a string shows the same label.
            /// </summary>
            public override string ToString()
            {
                return Text;
            }
        }
    }
}
