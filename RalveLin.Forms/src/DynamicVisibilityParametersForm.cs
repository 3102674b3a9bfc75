/*
 * Lists every visibility grip parameter of the session as a check box, checked where its Id is
 * among those the session reports for the given id and state. OK and Cancel close the dialog
 * through their DialogResult. The caller then reads VisibleParameterIds to get the Ids of the
 * checked items.
 */
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using RalveLin.UserInterface;

namespace RalveLin.Forms;

/// <summary>
/// Chooses which parameters show their grips in one visibility state of a dynamic block.
/// </summary>
public sealed class DynamicVisibilityParametersForm : Form
{
    private readonly CheckedListBox list = new() { Dock = DockStyle.Fill, CheckOnClick = true, IntegralHeight = false };

    public DynamicVisibilityParametersForm(DynamicBlockEditSession session, int id, string state)
    {
        Text = DialogText.Get("表示するパラメーター") + " - " + state;
        FormBorderStyle = FormBorderStyle.SizableToolWindow;
        ShowInTaskbar = false;
        StartPosition = FormStartPosition.CenterParent;
        ClientSize = new Size(340, 300);
        // A hash set turns each membership test in the loop below into a lookup instead of a scan
        // per parameter.
        var visible = session.GetVisibilityGripParameters(id, state).ToHashSet();
        foreach (var parameter in session.VisibilityGripParameters) list.Items.Add(parameter, visible.Contains(parameter.Id));
        var ok = new Button { Text = DialogText.Get("OK"), DialogResult = DialogResult.OK, Width = 80 };
        var cancel = new Button { Text = DialogText.Get("キャンセル"), DialogResult = DialogResult.Cancel, Width = 80 };
        var buttons = new FlowLayoutPanel { Dock = DockStyle.Bottom, FlowDirection = FlowDirection.RightToLeft, Height = 34 };
        buttons.Controls.Add(cancel);
        buttons.Controls.Add(ok);
        AcceptButton = ok;
        CancelButton = cancel;
        // The filling list is added before the bottom-docked buttons, so it takes only the space
        // they leave.
        Controls.Add(list);
        Controls.Add(buttons);
    }

    /// <summary>The ids of the checked parameters.</summary>
    public int[] VisibleParameterIds => list.CheckedItems.Cast<DynamicDefinitionItem>().Select(p => p.Id).ToArray();
}
