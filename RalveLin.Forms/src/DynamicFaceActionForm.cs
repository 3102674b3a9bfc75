/*
 * Builds a modal dialog that edits a face action's origin, direction and multiplier, and uses the
 * kind string to decide which fields can be edited and which note is shown. The constructor copies
 * the settings into text boxes. The OK handler parses the boxes back, rejects a zero direction or
 * a zero multiplier, and only after that writes the settings object and closes with OK. Any
 * ArgumentException raised while parsing or checking shows a message box, and the dialog stays
 * open with the settings unchanged; Cancel closes without touching them.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace RalveLin.Forms;

public sealed class DynamicFaceActionForm : Form
{
    /// <summary>
    /// Three boxes per vector, indexed 0, 1 and 2 for X, Y and Z. The constructor loop creates them
    /// and the OK handler reads them back.
    /// </summary>
    private readonly TextBox[] origin = new TextBox[3];
    private readonly TextBox[] direction = new TextBox[3];
    private readonly TextBox multiplier = new();
    public DynamicFaceActionForm(DynamicFaceActionSettings settings, string kind)
    {
        this.Text = DynamicBlockEditSession.KindLabel(kind);
        StartPosition = FormStartPosition.CenterParent;
        AutoScaleMode = AutoScaleMode.Dpi;
        ClientSize = new Size(600, 255);
        MinimumSize = new Size(580, 285);
        var root = new TableLayoutPanel
        {
            Dock = DockStyle.Fill,
            Padding = new Padding(12),
            ColumnCount = 4,
            RowCount = 5,
        };
        // The first column has a fixed width for the row labels, and the remaining three columns
        // split the rest evenly for X, Y and Z.
        root.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 145));
        for (int i = 0; i < 3; ++i)
            root.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 33.333f));
        var note = new Label
        {
            Text = kind == "BlockHoleDiameterAction"
                ? RalveLin.UserInterface.DialogText.Get("距離の値を穴の直径として使用します。同じ穴要素に登録した穴は一緒に変更します。")
                : kind == "BlockFaceCopyAction"
                    ? RalveLin.UserInterface.DialogText.Get("基準形状からの距離の増減分で、選択した穴・突起を1つコピーします。初期値ではコピーしません。")
                : RalveLin.UserInterface.DialogText.Get("初期値からの増減分を面に適用します。方向・回転軸はブロック内の座標です。"),
            Dock = DockStyle.Fill,
            AutoSize = true,
        };
        root.Controls.Add(note, 0, 0);
        root.SetColumnSpan(note, 4);
        root.Controls.Add(new Label { Text = RalveLin.UserInterface.DialogText.Get("軸の基点 X / Y / Z"), AutoSize = true }, 0, 1);
        root.Controls.Add(new Label { Text = RalveLin.UserInterface.DialogText.Get("移動方向／回転軸"), AutoSize = true }, 0, 2);
        // The settings are copied into arrays so the loop below can index the components by i.
        double[] o = { settings.Origin.x, settings.Origin.y, settings.Origin.z };
        double[] d = { settings.Direction.x, settings.Direction.y, settings.Direction.z };
        // Direction is editable for move, rotate and copy, and the origin only for rotate. For the
        // hole diameter kind, both stay disabled and keep their initial values.
        bool directional = kind is "BlockFaceMoveAction" or "BlockFaceRotateAction" or "BlockFaceCopyAction";
        for (int i = 0; i < 3; ++i)
        {
            origin[i] = new TextBox
            {
                Name = "origin" + i,
                Text = o[i].ToString("G12", System.Globalization.CultureInfo.CurrentCulture),
                Dock = DockStyle.Fill,
                Enabled = kind == "BlockFaceRotateAction",
            };
            direction[i] = new TextBox
            {
                Name = "direction" + i,
                Text = d[i].ToString("G12", System.Globalization.CultureInfo.CurrentCulture),
                Dock = DockStyle.Fill,
                Enabled = directional,
            };
            root.Controls.Add(origin[i], i + 1, 1);
            root.Controls.Add(direction[i], i + 1, 2);
        }
        root.Controls.Add(new Label { Text = RalveLin.UserInterface.DialogText.Get("増減量の倍率"), AutoSize = true }, 0, 3);
        multiplier.Text = settings.Multiplier.ToString("G12", System.Globalization.CultureInfo.CurrentCulture);
        // Disabled for the hole diameter kind, whose OK handler ignores this box and uses 1.0.
        multiplier.Enabled = kind != "BlockHoleDiameterAction";
        root.Controls.Add(multiplier, 1, 3);
        var buttons = new FlowLayoutPanel
        {
            FlowDirection = FlowDirection.RightToLeft,
            Dock = DockStyle.Fill,
            AutoSize = true,
        };
        var cancel = new Button { Text = RalveLin.UserInterface.DialogText.Get("キャンセル"), DialogResult = DialogResult.Cancel, AutoSize = true };
        var ok = new Button { Text = RalveLin.UserInterface.DialogText.Get("確定"), AutoSize = true, Name = "acceptFaceAction" };
        // OK has no DialogResult of its own, so the dialog closes only when this handler sets
        // DialogResult after every check has passed.
        ok.Click += (_, _) =>
        {
            try
            {
                // The locals shadow the fields of the same name, which is why the boxes are
                // reached through this.
                var origin = new GeoPoint(
                    DynamicParameterForm.Number(this.origin[0].Text),
                    DynamicParameterForm.Number(this.origin[1].Text),
                    DynamicParameterForm.Number(this.origin[2].Text));
                var direction = new GeoVector(
                    DynamicParameterForm.Number(this.direction[0].Text),
                    DynamicParameterForm.Number(this.direction[1].Text),
                    DynamicParameterForm.Number(this.direction[2].Text));
                double multiplier = kind == "BlockHoleDiameterAction"
                    ? 1.0
                    : DynamicParameterForm.Number(this.multiplier.Text);
                // Checked before any assignment, so a rejected input never partly overwrites the
                // settings. Disabled boxes are parsed too, so their initial values must still be
                // valid.
                if (direction.IsNullVector() || multiplier == 0.0)
                    throw new ArgumentException(RalveLin.UserInterface.DialogText.Get("方向と倍率は0以外にしてください。"));
                settings.Origin = origin;
                // Stored normalized, so an entry of (0, 0, 2) is saved as (0, 0, 1); only the
                // multiplier carries a scale.
                settings.Direction = direction.Normalized;
                settings.Multiplier = multiplier;
                DialogResult = DialogResult.OK;
            }
            catch (ArgumentException ex)
            {
                MessageBox.Show(this, ex.Message, RalveLin.UserInterface.DialogText.Get("入力を確認してください"));
            }
        };
        // With right-to-left flow, the cancel button is added first and so ends up rightmost, with
        // OK to its left.
        buttons.Controls.Add(cancel);
        buttons.Controls.Add(ok);
        root.Controls.Add(buttons, 0, 4);
        root.SetColumnSpan(buttons, 4);
        Controls.Add(root);
        // Enter runs OK's validation and Escape maps to Cancel.
        AcceptButton = ok;
        CancelButton = cancel;
    }
}
