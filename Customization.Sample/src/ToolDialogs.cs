/*
 * Shows WinForms dialogs for the IToolUi operations: a form of labelled inputs that returns values
 * by key, an OK/Cancel box, a read-only report with a copy button, and a progress window around
 * async work. Ask, Report and WaitAsync build their windows with Window and dispose them when the
 * call returns. Ask returns null unless the dialog closes with OK. Numeric answers come back as
 * invariant-culture strings. WaitAsync shows its window without blocking and cancels a linked
 * token when the user stops or closes it.
 */
using System.Runtime.InteropServices;

namespace Customization.Sample;

public interface IToolUi
{
    Dictionary<string, string>? Ask(string title, string note, params InputField[] fields);
    bool Confirm(string title, string message);
    void Report(string title, string message);
    Task<T?> WaitAsync<T>(string title, Func<CancellationToken, Task<T>> work, CancellationToken ct);
}

/// <summary>
/// Dependency-free Windows modal dialogs shown by the automation library.
/// </summary>
public sealed class ToolDialogs : IToolUi
{
    /// <summary>
    /// Shared frame with the title prefixed. It is a fixed, non-resizable dialog unless the caller
    /// changes the border style, as Report does.
    /// </summary>
    internal static Form Window(string title) => new()
    {
        Text = "APIサンプル — " + title,
        StartPosition = FormStartPosition.CenterParent,
        Font = new("Yu Gothic UI", 9),
        AutoScaleMode = AutoScaleMode.Dpi,
        MinimizeBox = false,
        MaximizeBox = false,
        ShowInTaskbar = false,
        FormBorderStyle = FormBorderStyle.FixedDialog
    };

    public Dictionary<string, string>? Ask(string title, string note, params InputField[] fields)
    {
        using var dialog = Window(title);
        // 46 for the note row, 39 for the button row and 16 of padding top and bottom make 117,
        // plus 39 per field. Three fields give 540×234.
        dialog.ClientSize = new(540, 117 + fields.Length * 39);

        var panel = new TableLayoutPanel
        {
            Dock = DockStyle.Fill,
            Padding = new(16),
            ColumnCount = 2,
            RowCount = fields.Length + 2
        };
        // Labels get a fixed 180-pixel column and inputs take the remaining width.
        panel.ColumnStyles.Add(new(SizeType.Absolute, 180));
        panel.ColumnStyles.Add(new(SizeType.Percent, 100));
        var description = new Label { Text = note, Dock = DockStyle.Fill, AutoSize = false };
        panel.Controls.Add(description, 0, 0);
        panel.SetColumnSpan(description, 2);
        panel.RowStyles.Add(new(SizeType.Absolute, 46));

        var controls = new Dictionary<string, Control>();
        for (var i = 0; i < fields.Length; i++)
        {
            var field = fields[i];
            panel.RowStyles.Add(new(SizeType.Absolute, 39));
            panel.Controls.Add(new Label { Text = field.Label, Dock = DockStyle.Fill, TextAlign = System.Drawing.ContentAlignment.MiddleLeft }, 0, i + 1);
            Control control;
            // Choices take precedence over Minimum. A set Minimum gives a numeric box whose Value
            // must be invariant-culture number text within Minimum..Maximum, or parsing or the
            // setter throws. Anything else gets a plain text box.
            if (field.Choices is {} choices)
            {
                var combo = new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList };
                combo.Items.AddRange(choices);
                combo.SelectedItem = field.Value;
                control = combo;
            }
            else if (field.Minimum is {} min)
                control = new NumericUpDown
                {
                    Minimum = min,
                    Maximum = field.Maximum,
                    DecimalPlaces = field.Decimals,
                    Value = decimal.Parse(field.Value, System.Globalization.CultureInfo.InvariantCulture),
                    ThousandsSeparator = true
                };
            else
                control = new TextBox { Text = field.Value, MaxLength = 32768 };
            control.Dock = DockStyle.Fill;
            control.Margin = new(3, 7, 3, 3);
            // Dictionary.Add throws on a repeated Key, so field keys must be unique.
            controls.Add(field.Key, control);
            // Row i + 1 because row 0 is taken by the note.
            panel.Controls.Add(control, 1, i + 1);
        }

        var buttons = new FlowLayoutPanel { Dock = DockStyle.Fill, FlowDirection = FlowDirection.RightToLeft };
        panel.RowStyles.Add(new(SizeType.Absolute, 39));
        var cancel = new Button { Text = "キャンセル", DialogResult = DialogResult.Cancel, AutoSize = true };
        var ok = new Button { Text = "実行", DialogResult = DialogResult.OK, AutoSize = true };
        // Right-to-left flow puts the first-added cancel button at the far right, with OK to its
        // left.
        buttons.Controls.Add(cancel);
        buttons.Controls.Add(ok);
        panel.Controls.Add(buttons, 0, fields.Length + 1);
        panel.SetColumnSpan(buttons, 2);
        dialog.Controls.Add(panel);
        // Enter triggers OK and Escape triggers cancel.
        dialog.AcceptButton = ok;
        dialog.CancelButton = cancel;

        // Any close other than OK yields null. Numeric boxes go through Typed; other controls give
        // their Text, which for a combo box is the selected choice.
        return dialog.ShowDialog(Form.ActiveForm) != DialogResult.OK ? null :
            controls.ToDictionary(x => x.Key, x => x.Value is NumericUpDown n ? Typed(n).ToString(System.Globalization.CultureInfo.InvariantCulture) : x.Value.Text);
    }

    // Mono's NumericUpDown keeps its old Value after a number is typed over its text, so the shown
    // text is read, held within the box's range; text that is no number leaves the Value.
    private static decimal Typed(NumericUpDown box) =>
        decimal.TryParse(box.Text, System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.CurrentCulture, out var typed) ? Math.Min(Math.Max(typed, box.Minimum), box.Maximum) : box.Value;

    /// <summary>
    /// True only for OK; Cancel or closing the box gives false.
    /// </summary>
    public bool Confirm(string title, string message) =>
        MessageBox.Show(Form.ActiveForm, message, "APIサンプル — " + title, MessageBoxButtons.OKCancel, MessageBoxIcon.Information) == DialogResult.OK;

    public void Report(string title, string message)
    {
        using var dialog = Window(title);
        // The only resizable dialog here, kept at least 450×280.
        dialog.FormBorderStyle = FormBorderStyle.Sizable;
        dialog.ClientSize = new(660, 440);
        dialog.MinimumSize = new(450, 280);
        // No wrapping and both scroll bars keep long or tab-separated lines intact.
        var text = new TextBox
        {
            Text = message,
            Multiline = true,
            ReadOnly = true,
            ScrollBars = ScrollBars.Both,
            WordWrap = false,
            Dock = DockStyle.Fill,
            Font = new("Yu Gothic UI", 10)
        };
        var footer = new FlowLayoutPanel
        {
            Dock = DockStyle.Bottom,
            Height = 42,
            FlowDirection = FlowDirection.RightToLeft,
            Padding = new(4)
        };
        var close = new Button { Text = "閉じる", DialogResult = DialogResult.OK };
        var copy = new Button { Text = "コピー" };
        copy.Click += (_, _) =>
        {
            // Clipboard.SetText throws ExternalException when another process holds the clipboard,
            // so the user is told to retry instead of the dialog failing.
            try { Clipboard.SetText(message); }
            catch (ExternalException)
            {
                MessageBox.Show(dialog, "コピーできませんでした。少し待って再実行してください。");
            }
        };
        footer.Controls.Add(close);
        footer.Controls.Add(copy);
        // Docking lays out the last-added control first, so the bottom footer takes its strip
        // before the text box fills what is left.
        dialog.Controls.Add(text);
        dialog.Controls.Add(footer);
        dialog.AcceptButton = close;
        // Enter and Escape both just close the report.
        dialog.CancelButton = close;
        dialog.ShowDialog(Form.ActiveForm);
    }

    public async Task<T?> WaitAsync<T>(string title, Func<CancellationToken, Task<T>> work, CancellationToken ct)
    {
        // Linked so that either the caller's token or the dialog can cancel the work.
        using var cancel = CancellationTokenSource.CreateLinkedTokenSource(ct);
        using var dialog = Window(title);
        dialog.ClientSize = new(420, 110);
        dialog.Controls.Add(new Label
        {
            Text = "計算中です。図面を変更せずにお待ちください。",
            Dock = DockStyle.Top,
            Height = 36,
            Padding = new(10)
        });
        dialog.Controls.Add(new ProgressBar { Style = ProgressBarStyle.Marquee, Dock = DockStyle.Top, Height = 20 });
        var stop = new Button { Text = "中止", Dock = DockStyle.Bottom, Height = 32 };
        stop.Click += (_, _) => cancel.Cancel();
        dialog.Controls.Add(stop);
        // Closing the window by any means cancels the work. This includes the Close in the finally
        // block, where the work has already ended.
        dialog.FormClosing += (_, _) => cancel.Cancel();
        // Shown modelessly so the method can await the work while the UI thread keeps processing
        // messages.
        dialog.Show(Form.ActiveForm);
        // The window closes whether the work completes, throws or is cancelled. Exceptions,
        // including cancellation, propagate to the caller.
        try { return await work(cancel.Token); }
        finally { dialog.Close(); }
    }
}
