/*
 * Tests the sample add-in and its helpers without a CAD host. Startup runs against a context that
 * records tabs and a user interface that answers nothing. The numbering dialog runs on its own STA
 * thread, where a timer types into it and confirms it. The duplicate finder and the measure report
 * get hand-built entity details and JSON. Each test builds its own context, thread or data, so no
 * state passes between them.
 */
using System.Text.Json;
using System.Windows.Forms;
using CyneVia.Api;
using Customization.Sample;

namespace CyneVia.Api.Tests;

public class SampleAddinTests
{
    /// <summary>
    /// Keeps every tab passed to RegisterTab in Tabs, in call order, so the test can inspect what
    /// startup registered.
    /// </summary>
    private sealed class Context : IAddinContext
    {
        public List<RibbonTab> Tabs { get; } = [];
        public ICadApi Api => null;
        public string AddinDirectory => "";
        public void RegisterTab(RibbonTab tab) => Tabs.Add(tab);
    }

    private sealed class NoUi : IToolUi
    {
        /// <summary>
        /// Answers every question as if the user dismissed it: Ask gives null, Confirm false,
        /// Report does nothing, and WaitAsync runs the work at once on the caller with the given
        /// token.
        /// </summary>
        public Dictionary<string, string> Ask(string title, string note, params InputField[] fields) => null;
        public bool Confirm(string title, string message) => false;
        public void Report(string title, string message) { }
        public Task<T> WaitAsync<T>(string title, Func<CancellationToken, Task<T>> work, CancellationToken ct) => work(ct);
    }

    [Fact]
    public void Startup_registers_one_tab_of_ten_commands_each_with_its_two_icons()
    {
        var context = new Context();
        new SampleAddin(new NoUi()).OnStartup(context);

        // Assert.Single requires exactly one registered tab. Its buttons are flattened panel by
        // panel, so the id order checked below is the order across all panels together.
        var buttons = Assert.Single(context.Tabs).Panels.SelectMany(p => p.Buttons).ToArray();
        Assert.Equal(["number", "replace", "case", "frame", "array", "similar", "duplicates", "bylayer", "measure", "blocks"], buttons.Select(b => b.Id));
        // Each button's small icon is its id plus 24.png and its large icon its id plus 48.png,
        // for example number24.png and number48.png.
        Assert.All(buttons, b => Assert.Equal((b.Id + "24.png", b.Id + "48.png"), (b.SmallIconPath, b.LargeIconPath)));
    }

    [Fact]
    public void Numbers_typed_over_the_boxes_of_the_numbering_dialog_are_returned_on_confirm()
    {
        Dictionary<string, string> values = null;
        // The dialog needs an STA thread. Ask runs its modal loop on this thread, so the timer
        // created here ticks inside that loop.
        var thread = new Thread(() =>
        {
            // types over each box's selected text as a user does, and confirms from inside the modal loop
            var timer = new System.Windows.Forms.Timer { Interval = 100 };
            timer.Tick += (_, _) =>
            {
                // A tick that comes before the dialog is shown finds no modal form and returns, so
                // the timer keeps polling every 100 ms.
                var dialog = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Modal);
                if (dialog == null) return;
                // The timer is stopped before typing, so a later tick cannot type into the dialog
                // or click it again while it closes.
                timer.Stop();
                // Lists every descendant depth-first, each child before its own children.
                IEnumerable<Control> All(Control c) => c.Controls.Cast<Control>().SelectMany(child => All(child).Prepend(child));
                // The TextBox inside each NumericUpDown is the part a user types into. The first
                // two spinners in control order get 3 and 5, and Zip drops any further ones.
                foreach (var (box, typed) in All(dialog).OfType<NumericUpDown>().Zip(["3", "5"], (n, t) => (All(n).OfType<TextBox>().Single(), t)))
                {
                    // Selecting all and replacing the selection overwrites the default 1 as typing
                    // would, so the dialog's own parsing of the text is what gets tested.
                    box.SelectAll();
                    box.SelectedText = typed;
                }
                ((Button)dialog.AcceptButton).PerformClick();
            };
            timer.Start();
            // Asks for two fields, start and step, each defaulting to 1 within ±1,000,000. The
            // call returns once the accept button has closed the dialog.
            values = new ToolDialogs().Ask("文字連番", "", new("start", "開始番号", "1", null, -1_000_000, 1_000_000, 0), new("step", "増分", "1", null, -1_000_000, 1_000_000, 0));
            timer.Dispose();
        });
        thread.SetApartmentState(ApartmentState.STA);
        thread.Start();
        // Join waits for the dialog to close, so values is set before the assert reads it.
        thread.Join();

        // The returned dictionary is keyed by the field names given to Ask.
        Assert.Equal(("3", "5"), (values["start"], values["step"]));
    }

    private static EntityDetail Line(string id, Point3 start, Point3 end) =>
        new(new EntityInfo(id, "Line", "0", null), false, "available", new LineDefinition(start, end));

    [Fact]
    public void A_later_line_over_the_same_points_in_reverse_is_a_duplicate()
    {
        // Line b runs from (10, 0.0005) back to the origin, so it is a reversed copy of a with one
        // end 0.0005 off, within the 0.001 tolerance. Line c ends at (10, 1), 1 away, so it is no
        // duplicate.
        var details = new[] { Line("a", new(0, 0, 0), new(10, 0, 0)), Line("b", new(10, 0.0005, 0), new(0, 0, 0)), Line("c", new(0, 0, 0), new(10, 1, 0)) };
        var attributes = details.Select(d => new AttributeInfo(d.Entity, new CadColor("byLayer", null), null, null, false)).ToArray();

        // Only the later line of a pair is reported, so a, which comes first, is not in the
        // result.
        Assert.Equal(["b"], ToolGeometry.Duplicates(details, attributes, 0.001));
    }

    [Fact]
    public void The_measure_report_totals_lengths_and_counts_entries_without_one()
    {
        // Two entries have lengths, 1500 and 500, and a third has only a kind. Only the first has
        // a section area, and that area is negative.
        var data = JsonDocument.Parse("[{\"length\":1500,\"sectionArea\":-2000000},{\"length\":500},{\"kind\":\"Text\"}]").RootElement;

        var report = ToolGeometry.MeasureReport(data);

        // 1500 + 500 = 2000 mm, shown also as 2 m, counted over 2 entries.
        Assert.Contains("長さ: 2000 mm  (2 m) / 2図形", report);
        // The area -2000000 is reported by its size, 2000000 mm² or 2 m², counted over the one
        // entry that has an area.
        Assert.Contains("面積: 2000000 mm²  (2 m²) / 1図形", report);
        // The Text entry has no length, so it is counted apart as excluded.
        Assert.Contains("長さの対象外: 1図形", report);
    }
}
