/*
 * Shows a small window that mirrors a PortPickAction. The prompt label shows the action's Message
 * and refreshes on each Changed event, while the checkbox, Reset and Cancel forward to
 * SetPointMode, ResetFace and Cancel. Any close runs Cancel unless Finish has set the finishing
 * flag first. The Changed handler is detached on FormClosed, so a closed form gets no more
 * updates.
 */
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace CyneVia.Ifc;

/// <summary>Dialog-bar UI for the Hole Port pick workflow: prompt text, a
/// face⇄point toggle, and Reset / Cancel.</summary>
public class PortPickForm : Form
{
    private PortPickAction? action;
    /// <summary>
    /// Set only by Finish, so the FormClosing handler skips the cancel call.
    /// </summary>
    private bool finishing;

    private IContainer? components = null;
    private TableLayoutPanel root = null!;
    private FlowLayoutPanel buttons = null!;
    private Label prompt = null!;
    private Label help = null!;
    private CheckBox pointMode = null!;
    private Button reset = null!;
    private Button cancel = null!;

    public PortPickForm()
    {
        InitializeComponent();
    }

    public PortPickForm(PortPickAction action) : this()
    {
        this.action = action;

        action.Changed += RefreshPrompt;
        pointMode.CheckedChanged += (_, _) => action.SetPointMode(pointMode.Checked);
        reset.Click += (_, _) => action.ResetFace();
        cancel.Click += (_, _) => action.Cancel();
        // An external close (command switch) must run the cancel path too; only
        // our own Finish() path suppresses it.
        FormClosing += (_, _) => { if (!finishing) action.Cancel(); };
        FormClosed += (_, _) => action.Changed -= RefreshPrompt;

        // Shows the current message immediately rather than waiting for the first Changed event.
        RefreshPrompt();
    }

    private void RefreshPrompt()
    {
        // The parameterless constructor leaves action null, and Changed may fire on a disposed
        // form.
        if (!IsDisposed && action != null)
            prompt.Text = action.Message;
    }

    /// <summary>Close on commit only, without running the cancel path.</summary>
    public void Finish()
    {
        finishing = true;
        Close();
    }

    protected override void Dispose(bool disposing)
    {
        if (disposing)
            components?.Dispose();
        base.Dispose(disposing);
    }

    private void InitializeComponent()
    {
        var resources = new ComponentResourceManager(typeof(PortPickForm));
        root = new TableLayoutPanel();
        prompt = new Label();
        help = new Label();
        buttons = new FlowLayoutPanel();
        pointMode = new CheckBox();
        reset = new Button();
        cancel = new Button();
        root.SuspendLayout();
        buttons.SuspendLayout();
        SuspendLayout();

        root.Name = "root";
        root.Dock = DockStyle.Fill;
        root.Padding = new Padding(10);
        root.ColumnCount = 1;
        root.RowCount = 3;
        root.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100f));
        root.RowStyles.Add(new RowStyle(SizeType.Percent, 100f));
        root.RowStyles.Add(new RowStyle(SizeType.Absolute, 52f));
        root.RowStyles.Add(new RowStyle(SizeType.Absolute, 40f));
        root.Controls.Add(prompt, 0, 0);
        root.Controls.Add(help, 0, 1);
        root.Controls.Add(buttons, 0, 2);

        prompt.Name = "prompt";
        prompt.Dock = DockStyle.Fill;
        prompt.Text = resources.GetString("prompt.Text");

        help.Name = "help";
        help.Dock = DockStyle.Fill;
        help.Text = resources.GetString("help.Text");

        buttons.Dock = DockStyle.Fill;
        buttons.Name = "buttons";
        buttons.Controls.Add(pointMode);
        buttons.Controls.Add(reset);
        buttons.Controls.Add(cancel);

        pointMode.Name = "pointMode";
        pointMode.Text = resources.GetString("pointMode.Text");
        pointMode.AutoSize = true;
        pointMode.Margin = new Padding(3, 7, 10, 3);

        reset.Name = "reset";
        reset.Text = resources.GetString("reset.Text");
        reset.AutoSize = true;

        cancel.Name = "cancel";
        cancel.Text = resources.GetString("cancel.Text");
        cancel.AutoSize = true;

        AutoScaleDimensions = new SizeF(96f, 96f);
        AutoScaleMode = AutoScaleMode.Dpi;
        ClientSize = new Size(550, 195);
        MinimumSize = new Size(530, 230);
        Controls.Add(root);
        Font = new Font("Yu Gothic UI", 9f);
        Name = "PortPickForm";
        Text = resources.GetString("$this.Text");
        StartPosition = FormStartPosition.Manual;
        ShowInTaskbar = false;
        MaximizeBox = false;
        MinimizeBox = false;

        root.ResumeLayout(false);
        buttons.ResumeLayout(false);
        buttons.PerformLayout();
        ResumeLayout(false);
    }
}
