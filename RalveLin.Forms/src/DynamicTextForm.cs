/*
 * Asks for one value in a modal dialog, either typed into a text box or, when values are given,
 * picked from a list of choices, and hands it back through InputValue. OK does not close the form
 * by itself: Accept closes it with OK only when a choice is selected and canChoose, if given,
 * allows it. Otherwise it shows the refusal notice and the dialog stays open.
 */
using System;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using RalveLin.UserInterface;

namespace RalveLin.Forms;

/// <summary>
/// Asks for one text, or, with <c>values</c>, for one of the given choices; choices that
/// <c>canChoose</c> refuses can't be taken (OK shows <c>disabledReason</c>).
/// </summary>
public sealed class DynamicTextForm : Form
{
    private readonly TextBox input = new() { Dock = DockStyle.Top };
    private readonly ListBox choices = new() { Dock = DockStyle.Fill, IntegralHeight = false };
    private readonly Func<string, bool>? canChoose;
    private readonly string? disabledReason;
    private readonly bool choosing;

    public DynamicTextForm(string title, string label, string initial, string[]? values = null, Func<string, bool>? canChoose = null, string? disabledReason = null)
    {
        this.canChoose = canChoose;
        this.disabledReason = disabledReason;
        choosing = values != null;
        Text = title;
        FormBorderStyle = FormBorderStyle.FixedDialog;
        MinimizeBox = MaximizeBox = false;
        ShowInTaskbar = false;
        StartPosition = FormStartPosition.CenterParent;
        ClientSize = new Size(360, choosing ? 260 : 96);
        var prompt = new Label { Text = label, Dock = DockStyle.Top, AutoSize = false, Height = 22, TextAlign = ContentAlignment.MiddleLeft };
        // DialogResult.None keeps a click from closing the form, so Accept alone decides;
        // AcceptButton below sends Enter to the same click.
        var ok = new Button { Text = DialogText.Get("OK"), DialogResult = DialogResult.None, Width = 80 };
        var cancel = new Button { Text = DialogText.Get("キャンセル"), DialogResult = DialogResult.Cancel, Width = 80 };
        var buttons = new FlowLayoutPanel { Dock = DockStyle.Bottom, FlowDirection = FlowDirection.RightToLeft, Height = 34 };
        buttons.Controls.Add(cancel);
        buttons.Controls.Add(ok);
        ok.Click += (s, e) => Accept();
        AcceptButton = ok;
        CancelButton = cancel;
        if (choosing)
        {
            choices.Items.AddRange(values!.Cast<object>().ToArray());
            // A double click accepts like OK, through the same checks.
            choices.DoubleClick += (s, e) => Accept();
            if (!string.IsNullOrEmpty(initial)) choices.SelectedItem = initial;
            Controls.Add(choices);
        }
        else
        {
            input.Text = initial ?? "";
            Controls.Add(input);
        }
        // The input is added before the prompt and the buttons, so docking places the buttons at
        // the bottom and the prompt at the top first, and the input gets the space that remains.
        Controls.Add(prompt);
        Controls.Add(buttons);
    }

    /// <summary>The entered text or the chosen value.</summary>
    public string InputValue => choosing ? choices.SelectedItem as string ?? "" : input.Text;

    private void Accept()
    {
        // With no item selected, OK does nothing and the dialog stays open.
        if (choosing && choices.SelectedItem == null) return;
        if (choosing && canChoose != null && !canChoose(InputValue))
        {
            MessageBox.Show(this, disabledReason ?? DialogText.Get("この項目は選択できません。"), Text, MessageBoxButtons.OK, MessageBoxIcon.Information);
            return;
        }
        DialogResult = DialogResult.OK;
        Close();
    }
}
