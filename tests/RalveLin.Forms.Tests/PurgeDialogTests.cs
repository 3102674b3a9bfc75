/*
 * Drives the purge dialog on the shared UI thread. A WinForms timer polls for the modal form that
 * ShowPurgeDialog opens, records its checklist entries and clicks its remove button. The test then
 * checks that the unused layer and block are gone and that a single undo brings both back.
 */
using System.Windows.Forms;
using RalveLin;
using RalveLin.GeoObject;
using Line = RalveLin.GeoObject.Line;

// the test classes run one after another: they share the kernel's global settings
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace RalveLin.Forms.Tests
{
    /// <summary>The purge dialog as the program's purge command shows it.</summary>
    [Collection("UI thread")]
    public class PurgeDialogTests
    {
        private readonly UiThread ui;

        public PurgeDialogTests(UiThread ui) => this.ui = ui;

        [Fact]
        public void PurgeListsAnUnusedLayerAndAnUnusedBlockAndRemovesThemAsOneUndoStep()
        {
            Project project = Project.CreateSimpleProject();
            project.LayerList.CreateOrFind("Unused");
            Block spare = Block.Construct();
            spare.Name = "Spare";
            spare.Add(Line.MakeLine(GeoPoint.Origin, new GeoPoint(1, 0, 0)));
            project.AddBlockDefinition(spare);
            // Set only inside the timer tick, then read after Invoke returns; it stays null if the
            // dialog never showed.
            string[] listed = null;
            bool removed = ui.Invoke(() =>
            {
                // reads the list and presses the dialog's remove button from inside its modal loop
                var timer = new System.Windows.Forms.Timer { Interval = 100 };
                timer.Tick += (_, _) =>
                {
                    // Until the modal form exists, the tick returns without stopping the timer, so
                    // it retries every 100 ms.
                    Form dialog = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Modal);
                    if (dialog == null) return;
                    timer.Stop();
                    listed = UiThread.AllControls(dialog).OfType<CheckedListBox>().Single().Items.Cast<object>().Select(i => i.ToString()).ToArray();
                    // Clicking the button with this caption closes the dialog, which ends
                    // ShowPurgeDialog's modal loop and gives its result.
                    UiThread.AllControls(dialog).OfType<Button>().Single(b => b.Text == "削除").PerformClick();
                };
                timer.Start();
                // The finally disposes the timer even if the dialog throws.
                try { return PurgeDialog.ShowPurgeDialog(project, null); }
                finally { timer.Dispose(); }
            });

            Assert.Contains("Layer: Unused", listed);
            Assert.Contains("Block: Spare", listed);
            Assert.True(removed);
            Assert.Null(project.LayerList.Get("Unused"));
            Assert.Null(project.FindBlockDefinition("Spare"));
            // one undo gives back all it removed
            Assert.True(project.Undo.UndoLastStep());
            Assert.NotNull(project.LayerList.Get("Unused"));
            Assert.NotNull(project.FindBlockDefinition("Spare"));
            Assert.Contains(project.LinePatternList, p => p.Name == "破線");
        }
    }
}
