/*
 * Edits an IFC component definition for a set of solids, lets the user place connection ports by
 * picking on the model, and writes the component with ComponentExporter. Classification, catalogue
 * property values and ports all live in the shared Definition; grid edits reach it only through
 * StoreProperties, which runs before a pick and before export. A pick parks the form in a static
 * slot and closes the modal dialog with Retry. The next PortPickAction claims the form, Follow
 * waits for that action to close, and Resume adds the port and reopens the dialog over the
 * remembered owner.
 */
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using RalveLin.GeoObject;
using RalveLin.UserInterface;

namespace CyneVia.Ifc;

/// <summary>
/// Step 1 of the IFC component export: the component definition (classification, names, origin, catalogue
/// properties, ports) and the output kind, then Export. "Pick port" closes the dialog with Retry and
/// <see cref="PortPickPending"/>; the caller then runs a <see cref="PortPickAction"/>, whose result comes back here
/// as a new port and shows the dialog again.
/// </summary>
public class ComponentExportForm : Form
{
    /// <summary>
    /// Holds at most one form between PickPort and the action that claims it; TakePendingPick
    /// empties the slot, so a second taker gets null.
    /// </summary>
    private static ComponentExportForm? pendingPick;
    private readonly List<Solid> solids;
    private readonly Action<ComponentDefinition>? applyToSources;
    /// <summary>
    /// First owner seen in OnShown; Resume reopens the dialog over it.
    /// </summary>
    private IWin32Window? owner;

    private TableLayoutPanel root = null!;
    private ComboBox classification = null!;
    private ComboBox output = null!;
    private Label note = null!;
    private PropertyGrid definitionGrid = null!;
    private DataGridView properties = null!;
    private ListBox ports = null!;
    private PropertyGrid portGrid = null!;
    private Button pick = null!;
    private Button remove = null!;
    private Button reverse = null!;
    private Button export = null!;
    private Button close = null!;

    public ComponentDefinition Definition { get; }
    /// <summary>True after "Pick port" closed the dialog, until the pick's result has come back.</summary>
    public bool PortPickPending { get; private set; }
    /// <summary>
    /// Casts the combo index straight to the enum, so the items added in InitializeComponent must
    /// stay in enum order.
    /// </summary>
    public IfcOutput Output { get => (IfcOutput)output.SelectedIndex; set => output.SelectedIndex = (int)value; }

    /// <param name="applyToSources">Called after a successful export with the exported definition, so the caller can
    /// keep it on the selected source objects.</param>
    public ComponentExportForm(List<Solid> solids, ComponentDefinition definition, Action<ComponentDefinition>? applyToSources)
    {
        this.solids = solids;
        this.applyToSources = applyToSources;
        Definition = definition;
        InitializeComponent();
        foreach (Classification c in Catalog.Default.Classifications) classification.Items.Add(c.DisplayLabel);
        // FindIndex returns -1 for an unknown id, which Math.Max turns into the first entry.
        // Changing the index from -1 raises SelectedIndexChanged, which fills the property rows.
        classification.SelectedIndex = Math.Max(0, Catalog.Default.Classifications.FindIndex(c => c.Id == definition.ClassificationId));
        Output = IfcOutput.ExportableIfc4Advanced;
        definitionGrid.SelectedObject = definition;
        RefreshPorts();
    }

    /// <summary>The dialog waiting for a port pick (taken once, by the pick action made for it).</summary>
    internal static ComponentExportForm? TakePendingPick()
    {
        var form = pendingPick;
        pendingPick = null;
        return form;
    }

    /// <summary>
    /// Hears when the pick closes; its result is added as a port and the dialog is shown again once the frame has
    /// finished removing the action.
    /// </summary>
    internal void Follow(PortPickAction action)
    {
        action.Closed += () =>
        {
            PortGeometryResult? result = action.Result;
            EventHandler? resume = null;
            // The handler unsubscribes itself, so Resume runs once, on the first idle after the
            // close.
            resume = (_, _) => { Application.Idle -= resume; Resume(action, result); };
            Application.Idle += resume;
        };
    }

    private void Resume(PortPickAction action, PortGeometryResult? result)
    {
        // The form may have been disposed while the pick ran; then nothing resumes.
        if (IsDisposed) return;
        PortPickPending = false;
        foreach (PortPickForm pickWindow in Application.OpenForms.OfType<PortPickForm>().ToArray()) pickWindow.Finish();
        if (result != null)
        {
            var port = new ConnectionPort();
            // The default name is kept unless taken; otherwise numbering starts at the port count
            // plus one and rises until unused, so with two ports the first candidate ends in 3.
            for (int n = Definition.Ports.Count + 1; Definition.Ports.Any(p => p.Name == port.Name); n++) port.Name = DialogText.Get("接続口") + n;
            result.Apply(port);
            Definition.Ports.Add(port);
            RefreshPorts();
            ports.SelectedIndex = ports.Items.Count - 1;
        }
        // A further pick for this dialog runs in the same frame on the same objects.
        if (ShowDialog(owner) == DialogResult.Retry && PortPickPending && action.Frame != null)
        {
            // Again must run only after the Retry, because PickPort has then refilled pendingPick,
            // which the new action's Source takes.
            PortPickAction next = action.Again();
            var pickWindow = new PortPickForm(next);
            action.Frame.SetAction(next);
            pickWindow.Show(owner);
        }
        else Dispose();
    }

    protected override void OnShown(EventArgs e)
    {
        owner ??= Owner;
        base.OnShown(e);
    }

    /// <summary>
    /// Math.Max maps an index of -1 to the first classification.
    /// </summary>
    private Classification Selected => Catalog.Default.Classifications[Math.Max(0, classification.SelectedIndex)];

    private void ClassificationChanged()
    {
        Definition.ClassificationId = Selected.Id;
        // Blank texts are dropped; the rest are translated and joined by two spaces.
        note.Text = string.Join("  ", new[] { Selected.Attributes, Selected.Connections }.Where(s => !string.IsNullOrWhiteSpace(s)).Select(DialogText.Get));
        // One row per catalogue property of the classification's sets, with the value stored in the definition.
        properties.Rows.Clear();
        foreach (PropertyDefinition p in Catalog.Default.Properties.Where(p => Selected.PropertySets.Contains(p.Set)))
        {
            int row = properties.Rows.Add(DialogText.Get(p.Label), Definition.Properties.TryGetValue(p.Key, out string? value) ? value : "", p.Unit);
            properties.Rows[row].Tag = p;
            properties.Rows[row].Cells[0].ToolTipText = DialogText.Get(p.Help);
            if (p.Choices.Length > 0)
            {
                var choice = new DataGridViewComboBoxCell();
                choice.Items.Add("");
                choice.Items.AddRange(p.Choices);
                // A stored value outside the choices, or none, shows as the empty entry.
                choice.Value = p.Choices.Contains(value) ? value : "";
                properties.Rows[row].Cells[1] = choice;
            }
        }
    }

    private void StoreProperties()
    {
        foreach (DataGridViewRow row in properties.Rows)
            if (row.Tag is PropertyDefinition p) Definition.Properties[p.Key] = Convert.ToString(row.Cells[1].Value) ?? "";
    }

    private void RefreshPorts()
    {
        ports.Items.Clear();
        foreach (ConnectionPort p in Definition.Ports) ports.Items.Add(p.Name);
        portGrid.SelectedObject = null;
    }

    /// <summary>
    /// List index equals the Definition.Ports index because RefreshPorts adds names in order; the
    /// bounds check covers -1 and a stale index.
    /// </summary>
    private ConnectionPort? SelectedPort => ports.SelectedIndex >= 0 && ports.SelectedIndex < Definition.Ports.Count ? Definition.Ports[ports.SelectedIndex] : null;

    private void PickPort()
    {
        StoreProperties();
        PortPickPending = true;
        pendingPick = this;
        // Retry closes the modal dialog; PortPickPending tells the caller to start the pick.
        DialogResult = DialogResult.Retry;
    }

    private void Export()
    {
        StoreProperties();
        using var save = new SaveFileDialog { Filter = "IFC (*.ifc)|*.ifc", DefaultExt = "ifc", FileName = Definition.Name + ".ifc" };
        if (save.ShowDialog(this) != DialogResult.OK) return;
        try
        {
            Cursor = Cursors.WaitCursor;
            // The stamp is set from the current solids before writing, and applyToSources runs
            // only if Write returns without throwing.
            Definition.GeometryStamp = ComponentGeometry.Stamp(solids);
            ExportResult result = ComponentExporter.Write(save.FileName, solids, Definition, Output);
            applyToSources?.Invoke(Definition);
            Cursor = Cursors.Default;
            MessageBox.Show(this, string.Format(DialogText.Get("{0} を書き出しました（ソリッド {1}、面 {2}）。"), result.File, result.Solids, result.Faces) +
                string.Concat(result.Notes.Select(n => Environment.NewLine + n)), Text);
            DialogResult = DialogResult.OK;
        }
        catch (Exception error)
        {
            // The dialog stays open after a failure, showing the innermost exception's message.
            Cursor = Cursors.Default;
            MessageBox.Show(this, error.GetBaseException().Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
        }
    }

    /// <summary>
    /// Only the value column of the property grid is editable; close is the CancelButton, so Esc
    /// returns Cancel.
    /// </summary>
    private void InitializeComponent()
    {
        root = new TableLayoutPanel { Dock = DockStyle.Fill, Padding = new Padding(8), ColumnCount = 2, RowCount = 4 };
        root.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 55f));
        root.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 45f));
        root.RowStyles.Add(new RowStyle(SizeType.Absolute, 58f));
        root.RowStyles.Add(new RowStyle(SizeType.Percent, 60f));
        root.RowStyles.Add(new RowStyle(SizeType.Percent, 40f));
        root.RowStyles.Add(new RowStyle(SizeType.Absolute, 40f));

        var top = new FlowLayoutPanel { Dock = DockStyle.Fill };
        classification = new ComboBox { Name = "classification", DropDownStyle = ComboBoxStyle.DropDownList, Width = 260 };
        classification.SelectedIndexChanged += (_, _) => ClassificationChanged();
        output = new ComboBox { Name = "output", DropDownStyle = ComboBoxStyle.DropDownList, Width = 200 };
        output.Items.AddRange([DialogText.Get("IFC4 曲面BRep"), DialogText.Get("IFC4 面分割BRep"), DialogText.Get("IFC2x3 面分割BRep")]);
        note = new Label { Name = "note", AutoSize = true, ForeColor = SystemColors.GrayText };
        top.Controls.AddRange([new Label { Text = DialogText.Get("分類"), AutoSize = true, Margin = new Padding(3, 7, 3, 3) }, classification,
            new Label { Text = DialogText.Get("出力形式"), AutoSize = true, Margin = new Padding(3, 7, 3, 3) }, output, note]);
        root.Controls.Add(top, 0, 0);
        root.SetColumnSpan(top, 2);

        definitionGrid = new PropertyGrid { Name = "definitionGrid", Dock = DockStyle.Fill, ToolbarVisible = false, HelpVisible = true };
        root.Controls.Add(definitionGrid, 0, 1);

        properties = new DataGridView { Name = "properties", Dock = DockStyle.Fill, AllowUserToAddRows = false, AllowUserToDeleteRows = false, RowHeadersVisible = false, AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill };
        properties.Columns.Add("label", DialogText.Get("属性"));
        properties.Columns.Add("value", DialogText.Get("値"));
        properties.Columns.Add("unit", DialogText.Get("単位"));
        properties.Columns[0].ReadOnly = properties.Columns[2].ReadOnly = true;
        root.Controls.Add(properties, 0, 2);

        var portPanel = new TableLayoutPanel { Dock = DockStyle.Fill, ColumnCount = 1, RowCount = 3 };
        portPanel.RowStyles.Add(new RowStyle(SizeType.AutoSize));
        portPanel.RowStyles.Add(new RowStyle(SizeType.Percent, 30f));
        portPanel.RowStyles.Add(new RowStyle(SizeType.Percent, 70f));
        var portButtons = new FlowLayoutPanel { Dock = DockStyle.Fill, AutoSize = true };
        pick = new Button { Name = "pick", Text = DialogText.Get("接続口を画面で指定"), AutoSize = true };
        remove = new Button { Name = "remove", Text = DialogText.Get("削除"), AutoSize = true };
        reverse = new Button { Name = "reverse", Text = DialogText.Get("向きを反転"), AutoSize = true };
        pick.Click += (_, _) => PickPort();
        remove.Click += (_, _) => { if (SelectedPort is { } p) { Definition.Ports.Remove(p); RefreshPorts(); } };
        reverse.Click += (_, _) => { if (SelectedPort is { } p) { PortGeometry.Reverse(p); portGrid.Refresh(); } };
        portButtons.Controls.AddRange([pick, remove, reverse]);
        ports = new ListBox { Name = "ports", Dock = DockStyle.Fill, IntegralHeight = false };
        ports.SelectedIndexChanged += (_, _) => portGrid.SelectedObject = SelectedPort;
        portGrid = new PropertyGrid { Name = "portGrid", Dock = DockStyle.Fill, ToolbarVisible = false, HelpVisible = false };
        portGrid.PropertyValueChanged += (_, _) => { if (SelectedPort is { } p && ports.SelectedIndex >= 0) ports.Items[ports.SelectedIndex] = p.Name; };
        portPanel.Controls.Add(portButtons, 0, 0);
        portPanel.Controls.Add(ports, 0, 1);
        portPanel.Controls.Add(portGrid, 0, 2);
        root.Controls.Add(portPanel, 1, 1);
        root.SetRowSpan(portPanel, 2);

        var bottom = new FlowLayoutPanel { Dock = DockStyle.Fill, FlowDirection = FlowDirection.RightToLeft };
        close = new Button { Name = "close", Text = DialogText.Get("閉じる"), AutoSize = true, DialogResult = DialogResult.Cancel };
        export = new Button { Name = "export", Text = DialogText.Get("書き出し..."), AutoSize = true };
        export.Click += (_, _) => Export();
        bottom.Controls.AddRange([close, export]);
        root.Controls.Add(bottom, 0, 3);
        root.SetColumnSpan(bottom, 2);

        AutoScaleDimensions = new SizeF(96f, 96f);
        AutoScaleMode = AutoScaleMode.Dpi;
        ClientSize = new Size(900, 600);
        MinimumSize = new Size(720, 480);
        Controls.Add(root);
        Font = new Font("Yu Gothic UI", 9f);
        Name = "ComponentExportForm";
        Text = DialogText.Get("IFCライブラリ書き出し");
        CancelButton = close;
        StartPosition = FormStartPosition.CenterParent;
        ShowInTaskbar = false;
        MinimizeBox = false;
    }
}
