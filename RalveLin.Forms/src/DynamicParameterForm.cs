/*
 * Copies a DynamicParameterSettings object into the dialog's boxes, enables only the fields its
 * kind uses, and writes the parsed entries back into that same object when OK is clicked. The
 * settings constructor depends on InitializeComponent having built the grid, because it moves each
 * Y box and adds a Z box beside it. Numbers are shown with FormatNumber and read back with Number
 * or Optional, all in the current culture. Invalid input raises ArgumentException, which the OK
 * handler shows in a message box without setting DialogResult, so the dialog stays open.
 */
using System.Globalization;
using RalveLin.UserInterface;

namespace RalveLin.Forms;

/// <summary>Dialog for editing the settings of a dynamic parameter. Fields that do not apply to the parameter's kind are disabled.</summary>
public sealed partial class DynamicParameterForm : Form
{
    /// <summary>
    /// Stays null when the parameterless constructor is used alone, and OkButton_Click then returns
    /// without doing anything.
    /// </summary>
    private DynamicParameterSettings? value;
    /// <summary>
    /// Set only by the settings constructor, so they are non-null whenever value is.
    /// </summary>
    private TextBox? firstZText, secondZText;

    public DynamicParameterForm()
    {
        InitializeComponent();
        // Runs after InitializeComponent has added the items, and before the settings constructor
        // sets SelectedIndex.
        DialogLocalization.LocalizeChoices(alignmentChoice);
        DialogLocalization.LocalizeChoices(chainChoice);
    }

    public DynamicParameterForm(DynamicParameterSettings value) : this()
    {
        this.value = value;
        labelText.Text = value.Label;
        secondaryLabelText.Text = value.SecondaryLabel;
        descriptionText.Text = value.Description;
        firstXText.Text = FormatNumber(value.First.x); firstYText.Text = FormatNumber(value.First.y);
        secondXText.Text = FormatNumber(value.Second.x); secondYText.Text = FormatNumber(value.Second.y);
        firstLabel.Text = DialogText.Get("基準点 X / Y / Z"); secondLabel.Text = DialogText.Get("終点 X / Y / Z");
        firstZText = AddZ(firstYText, value.First.z); secondZText = AddZ(secondYText, value.Second.z);
        minText.Text = FormatNumber(value.Minimum); maxText.Text = FormatNumber(value.Maximum); incrementText.Text = FormatNumber(value.Increment);
        choicesText.Text = string.Join("; ", value.Choices.Select(n => FormatNumber(n)));
        secondaryMinText.Text = FormatNumber(value.SecondaryMinimum); secondaryMaxText.Text = FormatNumber(value.SecondaryMaximum); secondaryIncrementText.Text = FormatNumber(value.SecondaryIncrement);
        secondaryChoicesText.Text = string.Join("; ", value.SecondaryChoices.Select(n => FormatNumber(n)));
        baseStateText.Text = value.BaseStateName; flippedStateText.Text = value.FlippedStateName;
        showCheck.Checked = value.ShowInProperties; gripCheck.Checked = value.ShowGrip;
        // magnitude covers kinds with a primary range; component covers the two kinds that also
        // use the secondary column.
        bool magnitude = value.Kind is DynamicParameterKind.Distance or DynamicParameterKind.Rotation or DynamicParameterKind.XY or DynamicParameterKind.Polar;
        bool component = value.Kind is DynamicParameterKind.XY or DynamicParameterKind.Polar;
        minText.Enabled = maxText.Enabled = incrementText.Enabled = choicesText.Enabled = magnitude;
        secondaryLabelText.Enabled = secondaryMinText.Enabled = secondaryMaxText.Enabled = secondaryIncrementText.Enabled = secondaryChoicesText.Enabled = component;
        baseStateText.Enabled = flippedStateText.Enabled = value.Kind == DynamicParameterKind.Flip;
        // Kinds listed here use only the first point, so the second point's boxes are greyed out.
        secondXText.Enabled = secondYText.Enabled = value.Kind is not (DynamicParameterKind.Lookup or DynamicParameterKind.Visibility or DynamicParameterKind.BasePoint or DynamicParameterKind.Point);
        secondZText.Enabled = secondXText.Enabled;
        chainChoice.Enabled = magnitude || value.Kind == DynamicParameterKind.Point;
        chainChoice.SelectedIndex = value.ChainActions ? 1 : 0;
        alignmentChoice.Enabled = value.Kind == DynamicParameterKind.Alignment;
        alignmentChoice.SelectedIndex = value.IsPerpendicular ? 0 : 1;
        // Only the enabled state changes; the box's Checked value is still written back on OK.
        if (value.Kind is DynamicParameterKind.BasePoint or DynamicParameterKind.Alignment) showCheck.Enabled = false;
        primaryHeading.Text = value.Kind == DynamicParameterKind.XY ? DialogText.Get("X成分")
            : value.Kind == DynamicParameterKind.Rotation ? DialogText.Get("角度（度）")
            : magnitude ? DialogText.Get("距離") : DialogText.Get("設定");
        secondaryHeading.Text = value.Kind == DynamicParameterKind.XY ? DialogText.Get("Y成分")
            : value.Kind == DynamicParameterKind.Polar ? DialogText.Get("角度（度）") : "";
    }

    /// <summary>
    /// Leading and trailing spaces are allowed by NumberStyles.Float. A value such as "1e400"
    /// parses to infinity and is rejected by the IsFinite check.
    /// </summary>
    internal static double Number(string text)
    {
        if (!double.TryParse(text, NumberStyles.Float, CultureInfo.CurrentCulture, out double result) || !double.IsFinite(result))
            throw new ArgumentException(DialogText.Get("有限の数値を入力してください。"));
        return result;
    }
    /// <summary>
    /// Blank or whitespace-only text becomes null; any other text must pass Number.
    /// </summary>
    internal static double? Optional(string text) => string.IsNullOrWhiteSpace(text) ? null : Number(text);
    /// <summary>
    /// G12 keeps a stored 0.30000000000000004 short, showing it as "0.3". Null is shown as an empty
    /// box.
    /// </summary>
    internal static string FormatNumber(double? n) => n?.ToString("G12", CultureInfo.CurrentCulture) ?? "";
    // Puts the Y box and a new Z box side by side in the cell the Y box occupied.
    private TextBox AddZ(TextBox y, double z)
    {
        // The Y box's grid cell is read before the box is removed, so the new panel can take its
        // exact position.
        var p = fields.GetPositionFromControl(y);
        fields.Controls.Remove(y);
        var panel = new TableLayoutPanel { Dock = DockStyle.Fill, ColumnCount = 2, Margin = Padding.Empty, Padding = Padding.Empty };
        panel.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 50)); panel.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 50));
        var z2 = new TextBox { Text = FormatNumber(z), Dock = DockStyle.Fill }; panel.Controls.Add(y, 0, 0); panel.Controls.Add(z2, 1, 0);
        fields.Controls.Add(panel, p.Column, p.Row);
        return z2;
    }
    private void OkButton_Click(object? sender, EventArgs e)
    {
        if (value is null) return;
        try
        {
            if (string.IsNullOrWhiteSpace(labelText.Text)) throw new ArgumentException(DialogText.Get("表示名を入力してください。"));
            value.Label = labelText.Text; value.SecondaryLabel = secondaryLabelText.Text; value.Description = descriptionText.Text;
            value.First = new GeoPoint(Number(firstXText.Text), Number(firstYText.Text), Number(firstZText!.Text));
            value.Second = new GeoPoint(Number(secondXText.Text), Number(secondYText.Text), Number(secondZText!.Text));
            value.Minimum = Optional(minText.Text); value.Maximum = Optional(maxText.Text); value.Increment = Optional(incrementText.Text);
            // Both ASCII and full-width semicolons separate entries, so "1;；2" gives [1, 2]. A
            // blank box gives an empty array.
            value.Choices = choicesText.Text.Split(new[] { ';', '；' }, StringSplitOptions.RemoveEmptyEntries).Select(Number).ToArray();
            value.SecondaryMinimum = Optional(secondaryMinText.Text); value.SecondaryMaximum = Optional(secondaryMaxText.Text); value.SecondaryIncrement = Optional(secondaryIncrementText.Text);
            value.SecondaryChoices = secondaryChoicesText.Text.Split(new[] { ';', '；' }, StringSplitOptions.RemoveEmptyEntries).Select(Number).ToArray();
            value.ShowInProperties = showCheck.Checked; value.ShowGrip = gripCheck.Checked; value.BaseStateName = baseStateText.Text; value.FlippedStateName = flippedStateText.Text;
            // A disabled chain box always saves false, whatever index it shows.
            value.IsPerpendicular = alignmentChoice.SelectedIndex == 0; value.ChainActions = chainChoice.Enabled && chainChoice.SelectedIndex == 1;
            DialogResult = DialogResult.OK;
        }
        catch (ArgumentException x) { MessageBox.Show(this, x.Message, DialogText.Get("入力を確認してください")); }
    }
}
