/*
 * Shows a saved block definition in a new, separate project, places one reference to it at the
 * origin, and lets the user try it out in a CAD canvas with a property panel. The constructor
 * builds the project, the reference and the button handlers. The frame that links canvas,
 * properties and project is created only in the Shown handler, so the button closures and
 * ProcessCmdKey depend on Shown having run. Undo steps recorded in the project's undo list are
 * taken back with Ctrl+Z. As the command handler, the form claims file and dynamic-block command
 * ids and reports them disabled.
 */
using System.ComponentModel;
using RalveLin.Actions;
using RalveLin.Attribute;
using RalveLin.GeoObject;
using RalveLin.UserInterface;

namespace RalveLin.Forms
{
    /// <summary>Tests a saved block definition through a throwaway preview reference.</summary>
    public sealed class DynamicBlockTestForm : Form, ICommandHandler
    {
        /// <summary>
        /// Stays null until Shown runs and goes back to null in Dispose; ProcessCmdKey and Dispose
        /// check for null before using it.
        /// </summary>
        private CadFrame? frame;
        private readonly Project project;
        private readonly BlockRef reference;
        /// <summary>Creates an empty designer shell for tooling.</summary>
        public DynamicBlockTestForm() => InitializeComponent();
        /// <summary>Creates a throwaway unit-aware preview reference for the block.</summary>
        /// <param name="definition">Existing saved block definition.</param>
        public DynamicBlockTestForm(Block definition) : this()
        {
            // The definition's attributes are updated against the new project before the
            // definition is added to it.
            project = Project.CreateSimpleProject(); definition.UpdateAttributes(project);
            project.AddBlockDefinition(definition);
            // Lengths are displayed in the unit that matches the definition's millimetres-per-unit
            // factor, so the preview reads in the block's own units.
            project.GetActiveModel().DisplayLengthUnit = DrawingUnits.DisplayUnitForFactor(definition.DefinitionMillimetersPerUnit);
            // The title loaded from resources gets the formatted unit symbol appended in brackets.
            Text = $"{Text} [{string.Format(StringTable.GetString("DynamicBlock.LengthUnitFormat"), DrawingUnits.Symbol(project.GetActiveModel().DisplayLengthUnit))}]";
            // The reference has scale 1 on all three axes, a zero rotation and the XY plane as its
            // base.
            reference = BlockCommandOperations.CreateBlockReference(definition, GeoPoint.Origin, 1, 1, 1, new Angle(0), Plane.XYPlane);
            project.GetActiveModel().Add(reference);
            // The reset runs inside an undo frame, so Ctrl+Z can take it back; frame is
            // dereferenced with ! because it is assigned only in Shown.
            DynamicBlockEditorForm.Bind(resetButton, () => { using (project.Undo.UndoFrame) reference.ResetDynamicBlock(); frame!.ActiveView?.InvalidateAll(); });
            DynamicBlockEditorForm.Bind(fitButton, () => frame!.ActiveView?.ZoomTotal(1.15));
            DynamicBlockEditorForm.Bind(backButton, Close);
            Shown += (_, _) =>
            {
                // The canvas gets the frame before the frame gets the project.
                frame = new CadFrame(properties, canvas, this); canvas.Frame = frame; frame.Project = project;
                DynamicBlockEditorForm.HideNonEditingPropertyPages(properties);
                var tools = ToolBars.MakeToolStrip(["MenuId.Projection.Direction", "MenuId.ViewPoint", "MenuId.ViewFixPoint",
                    "MenuId.Zoom.DetailPlus", "MenuId.Zoom.DetailMinus"], "test3DView", frame);
                bar.AutoSize = true; bar.AutoSizeMode = AutoSizeMode.GrowAndShrink;
                tools.GripStyle = ToolStripGripStyle.Hidden; tools.Dock = DockStyle.None;
                // The bar already holds the reset, fit and back buttons and the label at indexes 0
                // to 3, so index 3 puts the tools after the back button and moves the label to
                // index 4.
                bar.Controls.Add(tools); bar.Controls.SetChildIndex(tools, 3);
                // Switches to isometric only when the definition holds at least one Solid or
                // Shell.
                if (definition.Children.Any(g => g is Solid or Shell)) frame.OnCommand("MenuId.Projection.Direction.Isometric");
                frame.SetAction(new SelectObjectsAction(frame)); frame.SelectedObjects = new GeoObjectList(reference);
                // Uses the same 1.15 zoom factor as the fit button.
                frame.ActiveView?.ZoomTotal(1.15); canvas.Focus();
            };
        }

        /// <summary>Claims file and dynamic-block commands so they stay unavailable in the test form.</summary>
        /// <param name="id">Command identifier.</param>
        /// <returns><see langword="true"/> for known commands.</returns>
        public bool OnCommand(string id) => id.StartsWith("MenuId.File.", StringComparison.Ordinal) || id.StartsWith("DynamicBlock.", StringComparison.Ordinal);
        /// <summary>Updates test-form command state.</summary>
        /// <param name="id">Command identifier.</param>
        /// <param name="state">Command state to update.</param>
        /// <returns><see langword="true"/> for known commands.</returns>
        public bool OnUpdateCommand(string id, CommandState state) { if (!OnCommand(id)) return false; state.Enabled = false; return true; }
        /// <summary>No selected-menu behavior is needed by a test-only form.</summary>
        public void OnSelected(MenuWithHandler selected, bool selectedState) { }

        /// <summary>Ctrl+Z on the canvas takes back the last change of the preview (a dragged grip, a reset).</summary>
        protected override bool ProcessCmdKey(ref Message msg, Keys keyData)
        {
            // Ctrl+Z is handled only once the frame exists and the canvas has focus; every other
            // key goes to the base handler.
            if (frame != null && canvas.ContainsFocus && keyData == (Keys.Control | Keys.Z)) { project.Undo.UndoLastStep(); return true; }
            return base.ProcessCmdKey(ref msg, keyData);
        }

        /// <summary>Disconnects the editing view during disposal.</summary>
        /// <param name="disposing"><see langword="true"/> when managed resources may be released.</param>
        protected override void Dispose(bool disposing)
        { if (disposing && frame != null) { foreach (var view in frame.AllViews) if (view.Canvas != null) view.Disconnect(view.Canvas); frame.Dispose(false); frame = null; } if (disposing) components?.Dispose(); base.Dispose(disposing); }
        #region Designer generated code

        private System.ComponentModel.IContainer components;
        private CadCanvas canvas; private PropertiesExplorer properties; private SplitContainer split; private FlowLayoutPanel bar; private Button resetButton, fitButton, backButton; private Label instructionLabel;
        /// <summary>Creates the static layout.</summary>
        private void InitializeComponent()
        {
            var resources = new ComponentResourceManager(typeof(DynamicBlockTestForm));
            canvas = new CadCanvas(); properties = new PropertiesExplorer();
            split = new SplitContainer(); bar = new FlowLayoutPanel(); resetButton = new Button(); fitButton = new Button(); backButton = new Button(); instructionLabel = new Label();
            ((ISupportInitialize)split).BeginInit(); split.Panel1.SuspendLayout(); split.Panel2.SuspendLayout(); split.SuspendLayout(); bar.SuspendLayout(); SuspendLayout();
            canvas.Dock = DockStyle.Fill; canvas.Frame = null; canvas.LastRepeatableCommandId = null; canvas.Location = new Point(0, 0); canvas.Name = "canvas"; canvas.Size = new Size(660, 640); canvas.TabIndex = 0;
            properties.BackColor = Color.FromArgb(248, 249, 251); properties.Dock = DockStyle.Fill; properties.Frame = null; properties.Location = new Point(0, 0); properties.Name = "properties"; properties.Size = new Size(336, 640); properties.TabIndex = 0;
            split.Dock = DockStyle.Fill; split.Location = new Point(0, 40); split.Name = "split"; split.Panel1.Controls.Add(canvas); split.Panel2.Controls.Add(properties); split.Size = new Size(1000, 640); split.SplitterDistance = 660; split.TabIndex = 0;
            bar.AutoScroll = true; bar.Controls.Add(resetButton); bar.Controls.Add(fitButton); bar.Controls.Add(backButton); bar.Controls.Add(instructionLabel); bar.Dock = DockStyle.Top; bar.Location = new Point(0, 0); bar.Name = "bar"; bar.Size = new Size(1000, 40); bar.TabIndex = 1;
            resetButton.AutoSize = true; resetButton.Location = new Point(3, 3); resetButton.Name = "resetButton"; resetButton.Size = new Size(96, 25); resetButton.TabIndex = 0; resetButton.Text = resources.GetString("resetButton.Text");
            fitButton.AutoSize = true; fitButton.Location = new Point(105, 3); fitButton.Name = "fitButton"; fitButton.Size = new Size(75, 25); fitButton.TabIndex = 1; fitButton.Text = resources.GetString("fitButton.Text");
            backButton.AutoSize = true; backButton.Location = new Point(186, 3); backButton.Name = "backButton"; backButton.Size = new Size(75, 25); backButton.TabIndex = 2; backButton.Text = resources.GetString("backButton.Text");
            instructionLabel.AutoSize = true; instructionLabel.Location = new Point(267, 0); instructionLabel.Name = "instructionLabel"; instructionLabel.Padding = new Padding(8); instructionLabel.Size = new Size(322, 31); instructionLabel.TabIndex = 3; instructionLabel.Text = resources.GetString("instructionLabel.Text");
            AutoScaleDimensions = new SizeF(96F, 96F); AutoScaleMode = AutoScaleMode.Dpi; ClientSize = new Size(1000, 680); Controls.Add(split); Controls.Add(bar); Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon"))); Name = "DynamicBlockTestForm"; StartPosition = FormStartPosition.CenterParent; Text = resources.GetString("$this.Text");
            split.Panel1.ResumeLayout(false); split.Panel2.ResumeLayout(false); ((ISupportInitialize)split).EndInit(); split.ResumeLayout(false); bar.ResumeLayout(false); bar.PerformLayout(); ResumeLayout(false);
        }

        #endregion
    }
}
