using System.Drawing;
using System.Windows.Forms;
using RalveLin;
using RalveLin.GeoObject;
using RalveLin.Forms;
using RalveLin.UserInterface;
using Line = RalveLin.GeoObject.Line;
using Point = System.Drawing.Point;

namespace RalveLin.Forms.Tests
{
    /// <summary>The Windows Forms thread (with its message loop) on which the frame, canvas and dialogs live.</summary>
    public sealed class UiThread : IDisposable
    {
        private readonly Thread thread;
        private Control dispatcher;

        public UiThread()
        {
            using var ready = new ManualResetEventSlim();
            thread = new Thread(() =>
            {
                dispatcher = new Control();
                _ = dispatcher.Handle;
                ready.Set();
                Application.Run();
            });
            thread.SetApartmentState(ApartmentState.STA);
            thread.IsBackground = true;
            thread.Start();
            ready.Wait();
        }

        public T Invoke<T>(Func<T> work) => (T)dispatcher.Invoke(work);

        /// <summary>Every control inside <paramref name="control"/>, at any depth (a dialog's boxes and buttons).</summary>
        public static IEnumerable<Control> AllControls(Control control) => control.Controls.Cast<Control>().SelectMany(child => AllControls(child).Prepend(child));

        public void Dispose()
        {
            dispatcher.BeginInvoke(new Action(Application.ExitThread));
            thread.Join(5000);
        }
    }

    /// <summary>One UI thread for all the test classes that show forms: Mono's X11 driver hangs with two of them.</summary>
    [CollectionDefinition("UI thread")]
    public sealed class UiThreadCollection : ICollectionFixture<UiThread> { }

    /// <summary>
    /// A form holding a CadCanvas and a PropertiesExplorer, joined by a CadFrame as fmMain joins them, showing a
    /// project with a line from (0,0) to (100,0) and a 20 mm box standing on (20,20)..(40,40).
    /// </summary>
    [Collection("UI thread")]
    public class CadFrameTests : IDisposable
    {
        private readonly UiThread ui;
        private readonly Form form;
        private readonly CadCanvas canvas;
        private readonly CadFrame frame;
        private readonly PropertiesExplorer explorer;

        public CadFrameTests(UiThread ui)
        {
            this.ui = ui;
            (form, canvas, frame, explorer) = ui.Invoke(() =>
            {
                var f = new Form { Size = new Size(800, 600) };
                var explorer = new PropertiesExplorer { Dock = DockStyle.Right };
                var c = new CadCanvas { Dock = DockStyle.Fill };
                f.Controls.Add(c);
                f.Controls.Add(explorer);
                var cadFrame = new CadFrame(explorer, c, null);
                Project project = Project.CreateSimpleProject();
                project.GetActiveModel().Add(Line.MakeLine(GeoPoint.Origin, new GeoPoint(100, 0, 0)));
                project.GetActiveModel().Add(Make3D.MakeBox(new GeoPoint(20, 20, 0), 20 * GeoVector.XAxis, 20 * GeoVector.YAxis, 20 * GeoVector.ZAxis));
                cadFrame.Project = project;
                f.Show();
                return (f, c, cadFrame, explorer);
            });
        }

        /// <summary>The entries shown on a page of the explorer, at the top level.</summary>
        private TreeNode[] Nodes(string page) => ((PropertyPage)explorer.GetPropertyPage(page)).Controls.OfType<TreeView>().Single().Nodes.Cast<TreeNode>().ToArray();

        public void Dispose() => ui.Invoke(() => { form.Dispose(); return 0; });

        [Fact]
        public void PaintToBitmapOfTheModelViewCoversTheProjectedObjects()
        {
            Bitmap bitmap = ui.Invoke(() =>
            {
                ModelView view = Assert.IsType<ModelView>(canvas.GetView());
                return PaintToOpenGL.PaintToBitmap(view, 220, 220, 1.1, 0.0, Color.White, 0.0, 0.0, 0.0, 0.0, false, 0.0, 0.25);
            });
            int white = Color.White.ToArgb();
            var marked = (from x in Enumerable.Range(0, bitmap.Width) from y in Enumerable.Range(0, bitmap.Height)
                          where bitmap.GetPixel(x, y).ToArgb() != white select (x, y)).ToList();
            Assert.NotEmpty(marked);
            // the marked pixels span the drawing's extent, x 0..100 and y 0..40, fitted with the margin: 200 px for 100 mm
            int left = marked.Min(p => p.x), right = marked.Max(p => p.x), top = marked.Min(p => p.y), bottom = marked.Max(p => p.y);
            Assert.InRange(right - left, 195, 205);
            Assert.InRange(bottom - top, 76, 84);
            Point Pixel(double x, double y) => new Point((int)Math.Round(left + (right - left) * x / 100), (int)Math.Round(bottom - (bottom - top) * y / 40));
            bool Marked(double x, double y) { Point p = Pixel(x, y); return bitmap.GetPixel(p.X, p.Y).ToArgb() != white; }
            Assert.True(Marked(50, 0), "the line");
            Assert.True(Marked(30, 30), "the inside of the box seen from the top");
            Assert.True(Marked(20, 25) && Marked(40, 35), "the box's edges");
            Assert.False(Marked(70, 30), "empty space beside the box");
            Assert.False(Marked(30, 10), "empty space between the line and the box");
        }

        [Fact]
        public void CommandIdThroughTheCanvasStartsItsAction()
        {
            string started = ui.Invoke(() => canvas.ExecuteRepeatableCommand("MenuId.Constr.Line.TwoPoints") ? frame.ActiveAction.GetID() : null);

            Assert.Equal("Constr.Line.TwoPoints", started);
            Assert.Equal("MenuId.Constr.Line.TwoPoints", canvas.LastRepeatableCommandId);
        }

        // circle centre lines on a circle r80 about (200,-300), then the centre line between (600,-200)-(950,-200) and
        // (600,-400)-(950,-400): all three go on the one centre-line layer with the dash-dot pattern, which the view made
        // before that layer shows; undo takes them off
        [Fact]
        public void CentreLinesGoOnTheCentreLineLayerThatTheViewShowsAndUndoTakesThemOff()
        {
            var (layers, pattern, shown, centreLines, left) = ui.Invoke(() =>
            {
                Model model = frame.Project.GetActiveModel();
                Ellipse circle = Ellipse.Construct();
                circle.SetCirclePlaneCenterRadius(Plane.XYPlane, new GeoPoint(200, -300, 0), 80);
                using (frame.Project.Undo.UndoFrame) model.Add(new GeoObjectList(circle, Line.TwoPoints(new GeoPoint(600, -200, 0), new GeoPoint(950, -200, 0)), Line.TwoPoints(new GeoPoint(600, -400, 0), new GeoPoint(950, -400, 0))));
                frame.SnapMode = 0;
                ModelView view = Assert.IsType<ModelView>(canvas.GetView());
                view.ZoomTotal(1.1);
                void Click(double x, double y)
                {
                    PointF at = view.Projection.ProjectF(new GeoPoint(x, y, 0));
                    var click = new RalveLin.Substitutes.MouseEventArgs(RalveLin.Substitutes.MouseButtons.Left, 1, (int)Math.Round(at.X), (int)Math.Round(at.Y), 0);
                    view.OnMouseMove(click);
                    view.OnMouseDown(click);
                    view.OnMouseUp(click);
                }
                Assert.True(frame.OnCommand("MenuId.Constr.Line.CenterMark"));
                Click(280, -300);
                Assert.True(frame.OnCommand("MenuId.Constr.Line.CenterBetween"));
                Click(800, -200);
                Click(800, -400);
                Line[] lines = model.OfType<Line>().Where(l => l.Layer?.Name == "中心線").ToArray();
                Attribute.Layer layer = lines.FirstOrDefault()?.Layer;
                var result = (frame.Project.LayerList.Count(l => l.Name == "中心線"), layer?.LinePattern?.Name, layer != null && view.IsLayerVisible(layer), lines.Length, 0);
                Assert.True(frame.OnCommand("MenuId.Edit.Undo"));
                Assert.True(frame.OnCommand("MenuId.Edit.Undo"));
                result.Item5 = model.OfType<Line>().Count(l => l.Layer?.Name == "中心線");
                return result;
            });
            Assert.Equal(1, layers);
            Assert.Equal("CENTER", pattern);
            Assert.True(shown);
            Assert.Equal(3, centreLines);
            Assert.Equal(0, left);
        }

        /// <summary>A click (or with <paramref name="clicks"/> 2 the second press of a double click) on the world point.</summary>
        private static void Click(IView view, GeoPoint point, int clicks = 1)
        {
            PointF at = view.Projection.ProjectF(point);
            var click = new RalveLin.Substitutes.MouseEventArgs(RalveLin.Substitutes.MouseButtons.Left, clicks, (int)at.X, (int)at.Y, 0);
            view.OnMouseMove(click);
            view.OnMouseDown(click);
            view.OnMouseUp(click);
        }

        /// <summary>The multiline text editor's text box and its bar's entries (buttons and boxes by their text).</summary>
        private (RichTextBox text, Func<string, ToolStripItem> bar) Editor()
        {
            Control editor = UiThread.AllControls(canvas).OfType<UserControl>().Single();
            return (UiThread.AllControls(editor).OfType<RichTextBox>().Single(), name => UiThread.AllControls(editor).OfType<ToolStrip>().Single().Items.Cast<ToolStripItem>().First(i => i.Text == name || i.ToolTipText == name));
        }

        // Multiline text: the box (200,60)-(300,30) clicked, two lines typed in the editor that opens over it, the word
        // "word" made bold and 10 mm high with the bar, OK: the MText holds the codes, and one undo takes it back
        [Fact]
        public void AMultilineTextIsTypedAndFormattedInItsEditorAndOneUndoTakesItBack()
        {
            var (raw, plain, left) = ui.Invoke(() =>
            {
                frame.SnapMode = 0;
                IView view = canvas.GetView();
                Assert.True(frame.OnCommand("MenuId.Constr.Text.MText"));
                Click(view, new GeoPoint(200, 60, 0));
                Click(view, new GeoPoint(300, 30, 0));
                var (text, bar) = Editor();
                text.Text = "MTEXT-BOX\nsecond word";
                text.Select(17, 4);
                ((ToolStripButton)bar("B")).PerformClick();
                ((ToolStripComboBox)bar("文字高さ (mm)")).SelectedItem = "10";
                ((ToolStripButton)bar("OK")).PerformClick();
                MText made = frame.Project.GetActiveModel().OfType<MText>().Single();
                var result = (made.RawContent, made.TextString, 0);
                Assert.True(frame.OnCommand("MenuId.Edit.Undo"));
                result.Item3 = frame.Project.GetActiveModel().OfType<MText>().Count();
                return result;
            });
            Assert.Contains("|b1|", raw);
            Assert.Contains("\\H2x;word}", raw);
            Assert.Equal("MTEXT-BOX\nsecond word", plain);
            Assert.Equal(0, left);
        }

        // its ✕ ends the command and leaves no text
        [Fact]
        public void TheMultilineTextEditorsCancelLeavesNoText()
        {
            var (texts, action) = ui.Invoke(() =>
            {
                frame.SnapMode = 0;
                IView view = canvas.GetView();
                frame.OnCommand("MenuId.Constr.Text.MText");
                Click(view, new GeoPoint(200, 60, 0));
                Click(view, new GeoPoint(300, 30, 0));
                var (text, bar) = Editor();
                text.Text = "abc";
                ((ToolStripButton)bar("X")).PerformClick();
                return (frame.Project.GetActiveModel().OfType<MText>().Count(), frame.ActiveAction.GetID());
            });
            Assert.Equal(0, texts);
            Assert.Equal("SelectObjects", action);
        }

        // a double click on an MText with a 2x high word opens it in the editor with that format; a line added there is
        // one undo step
        [Fact]
        public void ADoubleClickedMultilineTextIsEditedInItsEditorAsOneUndoStep()
        {
            var (edited, undone) = ui.Invoke(() =>
            {
                MText mText = MText.Construct();
                mText.Location = new GeoPoint(200, 60, 0);
                mText.TextSize = 5;
                mText.RawContent = "{\\H2x;big} text";
                using (frame.Project.Undo.UndoFrame) frame.Project.GetActiveModel().Add(mText);
                IView view = canvas.GetView();
                Click(view, new GeoPoint(203, 58, 0));
                Click(view, new GeoPoint(203, 58, 0), 2);
                var (text, bar) = Editor();
                text.AppendText("\nmore");
                ((ToolStripButton)bar("OK")).PerformClick();
                string result = mText.RawContent;
                frame.OnCommand("MenuId.Edit.Undo");
                return (result, mText.RawContent);
            });
            Assert.Contains("\\H2x;big}", edited);
            Assert.Contains("\\Pmore", edited);
            Assert.Equal("{\\H2x;big} text", undone);
        }

        // a double click on an MText of two paragraphs, a bold word and the second line centred, shown large, opens its
        // editor with them, and a word changed there is kept (before, loaded again at the editor's first width, its
        // lines wrapped and Mono's alignment threw)
        [Fact]
        public void ADoubleClickedLargeMultilineTextOfTwoAlignedParagraphsOpensInItsEditor()
        {
            var (text, bold, centred, raw) = ui.Invoke(() =>
            {
                MText mText = MText.Construct();
                mText.Location = new GeoPoint(200, 60, 0);
                mText.TextSize = 30;
                mText.RawContent = "\\pql;Alpha {\\fDejaVu Sans|b1|i0;bold}\\P\\pqc;second line";
                using (frame.Project.Undo.UndoFrame) frame.Project.GetActiveModel().Add(mText);
                IView view = canvas.GetView();
                Click(view, new GeoPoint(205, 50, 0));
                Click(view, new GeoPoint(205, 50, 0), 2);
                var (box, bar) = Editor();
                box.Select(7, 1);
                bool b = box.SelectionFont.Bold;
                box.Select(13, 0);
                HorizontalAlignment alignment = box.SelectionAlignment;
                box.Select(11, 6);
                box.SelectedText = "other";
                ((ToolStripButton)bar("OK")).PerformClick();
                return (mText.TextString, b, alignment, mText.RawContent);
            });
            Assert.Equal("Alpha bold\nother line", text);
            Assert.True(bold);
            Assert.Equal(HorizontalAlignment.Center, centred);
            Assert.Contains("\\pqc;", raw);
        }

        // in the editor a word made bold with the bar, then End and Enter: a new line, typed on in bold (before, Mono kept
        // the length selected again by the bar after the caret moved on, and its SelectionFont threw on the new line)
        [Fact]
        public void EnterAfterAWordMadeBoldInTheMultilineTextEditorStartsANewLine()
        {
            string raw = ui.Invoke(() =>
            {
                frame.SnapMode = 0;
                IView view = canvas.GetView();
                frame.OnCommand("MenuId.Constr.Text.MText");
                Click(view, new GeoPoint(200, 60, 0));
                Click(view, new GeoPoint(300, 30, 0));
                var (text, bar) = Editor();
                text.Text = "Alpha bold";
                text.Select(6, 4);
                ((ToolStripButton)bar("B")).PerformClick();
                // End pressed, then Enter and "next" typed, as the message loop hands them to the text box
                void Send(int message, int key) => typeof(RichTextBox).GetMethod("WndProc", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic)
                    .Invoke(text, new object[] { Message.Create(text.Handle, message, new IntPtr(key), IntPtr.Zero) });
                Send(0x100, (int)Keys.End);
                foreach (char typed in "\rnext") Send(0x102, typed);
                ((ToolStripButton)bar("OK")).PerformClick();
                return frame.Project.GetActiveModel().OfType<MText>().Single().RawContent;
            });
            Assert.Equal("\\pql;Alpha {\\fDejaVu Sans|b1|i0;bold}\\P{\\fDejaVu Sans|b1|i0;next}", raw);
        }

        // an MText whose content was typed on its property page, opened in the editor and closed with OK, keeps it (before,
        // its bold had moved one letter on, and the line end was read bold; the plain space between two underlined
        // words took the underline of the word before it; the bold last letter was read plain)
        [Fact]
        public void AMultilineTextOpenedInItsEditorAndClosedWithOkKeepsItsContent()
        {
            string[] contents = { "\\pql;Beta {\\fDejaVu Sans|b1|i0;bold}\\P\\pqc;third row", "\\pql;{\\Lunder\\l} {\\Lline\\l}", "\\pql;abc{\\fDejaVu Sans|b1|i0;d}" };
            string[] raws = ui.Invoke(() =>
            {
                MText mText = MText.Construct();
                mText.Location = new GeoPoint(200, 60, 0);
                mText.TextSize = 5;
                mText.Font = "DejaVu Sans";
                using (frame.Project.Undo.UndoFrame) frame.Project.GetActiveModel().Add(mText);
                IView view = canvas.GetView();
                return contents.Select(content =>
                {
                    mText.RawContent = content;
                    Click(view, new GeoPoint(203, 58, 0));
                    Click(view, new GeoPoint(203, 58, 0), 2);
                    ((ToolStripButton)Editor().bar("OK")).PerformClick();
                    return mText.RawContent;
                }).ToArray();
            });
            Assert.Equal(contents, raws);
        }

        // an MText of a narrowed word, a letter added in its editor: the word stays narrowed
        [Fact]
        public void ANarrowedWordKeepsItsWidthThroughTheMultilineTextEditor()
        {
            string raw = ui.Invoke(() =>
            {
                MText mText = MText.Construct();
                mText.Location = new GeoPoint(200, 60, 0);
                mText.TextSize = 5;
                mText.RawContent = "{\\W0.5x;narrow} text";
                using (frame.Project.Undo.UndoFrame) frame.Project.GetActiveModel().Add(mText);
                IView view = canvas.GetView();
                Click(view, new GeoPoint(201, 58, 0));
                Click(view, new GeoPoint(201, 58, 0), 2);
                var (text, bar) = Editor();
                text.Select(1, 0);
                text.SelectedText = "a";
                ((ToolStripButton)bar("OK")).PerformClick();
                return mText.RawContent;
            });
            Assert.Contains("\\W0.5x;naarrow}", raw);
        }

        // an MText of a 2x high word and a plain one, opened in its editor (all selected) and made bold: the first stays 2x high
        [Fact]
        public void TextOfTwoSizesMadeBoldInTheMultilineTextEditorKeepsItsSizes()
        {
            string raw = ui.Invoke(() =>
            {
                MText mText = MText.Construct();
                mText.Location = new GeoPoint(200, 60, 0);
                mText.TextSize = 5;
                mText.RawContent = "{\\H2x;big} text";
                using (frame.Project.Undo.UndoFrame) frame.Project.GetActiveModel().Add(mText);
                IView view = canvas.GetView();
                Click(view, new GeoPoint(203, 58, 0));
                Click(view, new GeoPoint(203, 58, 0), 2);
                var bar = Editor().bar;
                ((ToolStripButton)bar("B")).PerformClick();
                ((ToolStripButton)bar("OK")).PerformClick();
                return mText.RawContent;
            });
            Assert.Contains("\\H2x;big}", raw);
            Assert.DoesNotContain("b0", raw);
        }

        // an MText of a 2x high word over two plain lines, opened in its editor (all selected) and made bold: each line is
        // made bold in its own size (Mono's RichTextBox counts each selected line end twice in SelectionLength)
        [Fact]
        public void TextOfThreeLinesMadeBoldInTheMultilineTextEditorKeepsItsLinesAndSizes()
        {
            var (raw, plain) = ui.Invoke(() =>
            {
                MText mText = MText.Construct();
                mText.Location = new GeoPoint(200, 60, 0);
                mText.TextSize = 5;
                mText.RawContent = "{\\H2x;big}\\Pline two\\Pthree";
                using (frame.Project.Undo.UndoFrame) frame.Project.GetActiveModel().Add(mText);
                IView view = canvas.GetView();
                Click(view, new GeoPoint(203, 58, 0));
                Click(view, new GeoPoint(203, 58, 0), 2);
                var bar = Editor().bar;
                ((ToolStripButton)bar("B")).PerformClick();
                ((ToolStripButton)bar("OK")).PerformClick();
                return (mText.RawContent, mText.PlainText);
            });
            Assert.Equal("big\nline two\nthree", plain);
            Assert.Contains("b1|i0;\\H2x;big}", raw);
            Assert.Contains("b1|i0;line two}", raw);
            Assert.Contains("b1|i0;three}", raw);
        }

        // an MText whose line starts with a bold word before a long run, shown at 18 pt, opens in its editor with the word bold
        // at every double click (before, the text loaded before the editor had a handle lay wrapped with the bold as an
        // empty tag at the line's start, and unwrapping it threw in Mono's kerning cache)
        [Fact]
        public void AMultilineTextWithABoldWordBeforeALongRunOpensInItsEditorAtEveryDoubleClick()
        {
            bool[] bold = ui.Invoke(() =>
            {
                IView view = canvas.GetView();
                MText mText = MText.Construct();
                mText.Location = new GeoPoint(200, 60, 0);
                mText.TextSize = 18 / (0.75 * view.Projection.WorldToDeviceFactor);
                mText.Font = "DejaVu Sans";
                mText.RawContent = "{\\fDejaVu Sans|b1|i0;Bold} indented paragraph that wraps onto a second line here";
                using (frame.Project.Undo.UndoFrame) frame.Project.GetActiveModel().Add(mText);
                return Enumerable.Range(0, 3).Select(_ =>
                {
                    Click(view, new GeoPoint(201, 59, 0));
                    Click(view, new GeoPoint(201, 59, 0), 2);
                    var (box, bar) = Editor();
                    box.Select(0, 4);
                    bool b = box.SelectionFont.Bold;
                    ((ToolStripButton)bar("X")).PerformClick();
                    return b;
                }).ToArray();
            });
            Assert.Equal(new[] { true, true, true }, bold);
        }

        // a text typed in the editor with its lines left, right, centred and left keeps them after OK and after two opens
        // closed with OK (before, Mono read each line end between paragraphs of different alignments as Left, and that
        // Left, written before the paragraph break, set the paragraph before it to Left when opened again)
        [Fact]
        public void AMultilineTextOfDifferentlyAlignedLinesKeepsThemThroughItsEditor()
        {
            var (raws, shown) = ui.Invoke(() =>
            {
                frame.SnapMode = 0;
                IView view = canvas.GetView();
                frame.OnCommand("MenuId.Constr.Text.MText");
                Click(view, new GeoPoint(200, 60, 0));
                Click(view, new GeoPoint(300, 30, 0));
                var (text, bar) = Editor();
                text.Text = "Left line\nRight line\nMid line\nBack left";
                text.Select(12, 0);
                ((ToolStripButton)bar("R")).PerformClick();
                text.Select(23, 0);
                ((ToolStripButton)bar("C")).PerformClick();
                ((ToolStripButton)bar("OK")).PerformClick();
                MText mText = frame.Project.GetActiveModel().OfType<MText>().Single();
                var result = new List<string> { mText.RawContent };
                HorizontalAlignment[] alignments = null;
                for (int cycle = 0; cycle < 2; cycle++)
                {
                    Click(view, new GeoPoint(201, 59, 0));
                    Click(view, new GeoPoint(201, 59, 0), 2);
                    (text, bar) = Editor();
                    alignments = new[] { 0, 12, 23, 33 }.Select(i => { text.Select(i, 0); return text.SelectionAlignment; }).ToArray();
                    ((ToolStripButton)bar("OK")).PerformClick();
                    result.Add(mText.RawContent);
                }
                return (result, alignments);
            });
            Assert.All(raws, raw => Assert.Equal("\\pql;Left line\\P\\pqr;Right line\\P\\pqc;Mid line\\P\\pql;Back left", raw));
            Assert.Equal(new[] { HorizontalAlignment.Left, HorizontalAlignment.Right, HorizontalAlignment.Center, HorizontalAlignment.Left }, shown);
        }

        // an MText whose centred first paragraph wraps in its editor at 12 pt: a click on the wrapped line, Down, Up, End, a
        // word typed there and C, OK, then an open closed with OK: the word is in, the paragraphs keep their alignments (before,
        // Mono's RichTextBox threw on the alignment of a selection on a wrapped line of the first paragraph)
        [Fact]
        public void AMultilineTextWhoseFirstParagraphWrapsInItsEditorIsEditedThere()
        {
            const string head = "\\pqc;First paragraph of ordinary plain text, long enough to need a second line in the editor";
            string[] raws = ui.Invoke(() =>
            {
                IView view = canvas.GetView();
                MText mText = MText.Construct();
                mText.Location = new GeoPoint(200, 60, 0);
                mText.TextSize = 12 / (0.75 * view.Projection.WorldToDeviceFactor);
                mText.RectangleWidth = 20;
                mText.Font = "DejaVu Sans";
                mText.RawContent = head + "\\P\\pql;Second paragraph";
                using (frame.Project.Undo.UndoFrame) frame.Project.GetActiveModel().Add(mText);
                return Enumerable.Range(0, 2).Select(cycle =>
                {
                    Click(view, new GeoPoint(201, 59, 0));
                    Click(view, new GeoPoint(201, 59, 0), 2);
                    var (text, bar) = Editor();
                    if (cycle == 0)
                    {
                        // keys handed to the text box's WndProc as the message loop does
                        void Send(int message, int key) => typeof(RichTextBox).GetMethod("WndProc", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic)
                            .Invoke(text, new object[] { Message.Create(text.Handle, message, new IntPtr(key), IntPtr.Zero) });
                        Assert.True(text.GetLineFromCharIndex(80) > 0);
                        text.Select(80, 0);
                        foreach (Keys key in new[] { Keys.Down, Keys.Up, Keys.End }) Send(0x100, (int)key);
                        foreach (char typed in " word") Send(0x102, typed);
                        ((ToolStripButton)bar("C")).PerformClick();
                    }
                    ((ToolStripButton)bar("OK")).PerformClick();
                    return mText.RawContent;
                }).ToArray();
            });
            Assert.All(raws, raw => Assert.Equal(head + " word\\P\\pql;Second paragraph", raw));
        }

        // a double click on an MText near the canvas's bottom right corner opens its editor wholly inside the canvas
        [Fact]
        public void TheMultilineTextEditorOfATextNearTheCornerLiesInsideTheCanvas()
        {
            var (editor, client) = ui.Invoke(() =>
            {
                IView view = canvas.GetView();
                MText mText = MText.Construct();
                mText.Location = view.Projection.DrawingPlanePoint(new Point(canvas.ClientSize.Width - 80, canvas.ClientSize.Height - 30));
                mText.TextSize = 5;
                mText.RawContent = "corner";
                using (frame.Project.Undo.UndoFrame) frame.Project.GetActiveModel().Add(mText);
                Click(view, mText.Location + new GeoVector(2, -2, 0));
                Click(view, mText.Location + new GeoVector(2, -2, 0), 2);
                return (UiThread.AllControls(canvas).OfType<UserControl>().Single().Bounds, canvas.ClientRectangle);
            });
            Assert.True(client.Contains(editor), editor + " in " + client);
        }

        [Fact]
        public void UiServiceOpensThePartsListDialogAndKeepsItsDataOnOk()
        {
            // a column of the drawing's own third among the shown ones
            var original = new PartsListData();
            original.Columns.Insert(2, new PartsListColumnDefinition("Finish", "仕上げ", 20, true));
            var data = new PartsListDialogData(original, new List<PartsListRow>());
            string opened = null;
            bool accepted = ui.Invoke(() =>
            {
                // closes the dialog from inside its modal loop, as a user pressing OK
                var timer = new System.Windows.Forms.Timer { Interval = 100 };
                timer.Tick += (_, _) =>
                {
                    Form dialog = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Modal);
                    if (dialog == null) return;
                    timer.Stop();
                    opened = dialog.GetType().Name;
                    ((Button)dialog.AcceptButton).PerformClick();
                };
                timer.Start();
                try { return frame.UIService.ShowPartsListDialog(data); }
                finally { timer.Dispose(); }
            });

            Assert.Equal("PartsListDialog", opened);
            Assert.True(accepted);
            // OK hands back the dialog's edited copy in place of the caller's data
            Assert.NotNull(data.Data);
            Assert.NotSame(original, data.Data);
            Assert.Equal(new[] { "Item", "PartNumber", "Finish", "Description", "Quantity" }, PartsListVariables.ActiveColumns(data.Data.Columns).Select(c => c.Variable));
        }

        [Fact]
        public void CancellableProgressBoxClosesWhenTheProgressGoesToTheStatusBar()
        {
            var statusBar = new List<bool>();
            (bool opened, bool open) = ui.Invoke(() =>
            {
                // as fmMain sets it: the frame's progress goes to the main window's status bar
                frame.ProgressAction = (show, percent, title) => statusBar.Add(show);
                frame.UIService.ShowCancellableProgress("シェルを計算しています（Escで中止）", () => { });
                bool shown = Application.OpenForms.OfType<ProgressForm>().Any(f => f.Visible);
                frame.UIService.ShowProgressBar(false, 0.0, null);
                return (shown, Application.OpenForms.OfType<ProgressForm>().Any(f => f.Visible));
            });

            Assert.True(opened);
            Assert.False(open);
            Assert.Equal(new[] { false }, statusBar);
        }

        [Fact]
        public void TheSettingsPagesStandBeforeTheActionPageAndTheGlobalPageChangesASetting()
        {
            var (titles, project, layers, changed, interval) = ui.Invoke(() =>
            {
                TabControl tabs = explorer.Controls.OfType<TabControl>().Single();
                string[] shown = tabs.TabPages.Cast<PropertyPage>().Select(p => p.TitleId).ToArray();
                tabs.SelectedTab = (PropertyPage)explorer.GetPropertyPage("Global");
                IPropertyEntry entry = Nodes("Global").Select(n => (IPropertyEntry)n.Tag).Single(e => e.ResourceId == "AutoSave.IntervalMinutes");
                string name = null;
                SettingChangedDelegate seen = (n, v) => name = n;
                Settings.GlobalSettings.SettingChangedEvent += seen;
                entry.EndEdit(false, true, "3");
                Settings.GlobalSettings.SettingChangedEvent -= seen;
                int value = Settings.GlobalSettings.GetIntValue("AutoSave.IntervalMinutes", 0);
                Settings.GlobalSettings.SetValue("AutoSave.IntervalMinutes", 10);
                return (shown, ((IPropertyEntry)Nodes("Project").First().Tag).ResourceId, Nodes("View").Single().Nodes.Cast<TreeNode>().Select(n => n.Text).ToArray(), name, value);
            });
            Assert.Equal(new[] { "Project", "Global", "View", "Action" }, titles);
            Assert.Equal("Project.TextDefaults", project);
            Assert.Equal(new[] { "0: " + new BooleanProperty("View.Layer", "YesNo.Values").Choices[1] }, layers);
            Assert.Equal("AutoSave.IntervalMinutes", changed);
            Assert.Equal(3, interval);
        }

        [Fact]
        public void ASelectedClothoidShowsItsEntriesOnTheActionPageAndAnEditChangesIt()
        {
            var (group, length) = ui.Invoke(() =>
            {
                Clothoid clothoid = Clothoid.Construct();
                clothoid.SetData(GeoPoint.Origin, GeoVector.XAxis, GeoVector.YAxis, 50, 0, 40);
                frame.Project.GetActiveModel().Add(clothoid);
                frame.SelectedObjects = new GeoObjectList(clothoid);
                TreeNode shown = Nodes("Action").Single();
                shown.Nodes.Cast<TreeNode>().Select(n => (IPropertyEntry)n.Tag).Single(e => e.ResourceId == "Clothoid.EndLength").EndEdit(false, true, "25");
                return (((IPropertyEntry)shown.Tag).ResourceId, clothoid.EndLength);
            });
            Assert.Equal("Clothoid.Object", group);
            Assert.Equal(25, length, 6);
        }

        [Fact]
        public void AMeasureShowsItsResultAsSoonAsItHasComputedIt()
        {
            string[] rows = ui.Invoke(() =>
            {
                Assert.True(frame.OnCommand("MenuId.Measure.Calculate.SolidMassProperties"));
                IView view = canvas.GetView();
                PointF top = view.Projection.ProjectF(new GeoPoint(30, 30, 20));
                var click = new RalveLin.Substitutes.MouseEventArgs(RalveLin.Substitutes.MouseButtons.Left, 1, (int)top.X, (int)top.Y, 0);
                view.OnMouseMove(click);
                view.OnMouseUp(click);
                return Nodes("Action").Select(n => n.Text).ToArray();
            });
            Assert.StartsWith("ソリッド: ", rows[0]);
            Assert.Contains(rows, row => row.Contains("容積 = 8000"));
            Assert.Contains(rows, row => row.Contains("重心点 = 30, 30, 10"));
        }

        [Fact]
        public void ARefusedInputShowsItsErrorBelowItAndTheActionStaysForTheCorrection()
        {
            var (action, texts, colour) = ui.Invoke(() =>
            {
                frame.SelectedObjects = new GeoObjectList(frame.Project.GetActiveModel().OfType<Line>().First());
                Assert.True(frame.OnCommand("MenuId.Block"));
                Nodes("Action").Select(n => (IPropertyEntry)n.Tag).First(e => e.ResourceId == "Block.Command.Name").EndEdit(false, true, " ");
                // the base point as it is given
                frame.ActiveAction.OnEnter(frame);
                TreeNode[] nodes = Nodes("Action");
                return (frame.ActiveAction.GetID(), nodes.Take(2).Select(n => n.Text).ToArray(), nodes[1].ForeColor);
            });
            Assert.Equal("Construct.NamedBlock", action);
            Assert.Equal(StringTable.GetString("Block.Error.NameRequired"), texts[1]);
            Assert.Equal(Color.Red, colour);
        }

        [Fact]
        public void PointsTypedIntoTheActionPageMakeAPolylineAndASplineThroughThem()
        {
            string[] square = { "0;0;0", "100;0;0", "100;60;0", "0;60;0", "0;0;0" };
            var (polyline, closed, line, spline) = ui.Invoke(() =>
            {
                IGeoObject Make(string command, string entry, params string[] typed)
                {
                    Assert.True(frame.OnCommand(command));
                    foreach (string text in typed) Nodes("Action").Select(n => (IPropertyEntry)n.Tag).Single(e => e.ResourceId == entry).EndEdit(false, true, text);
                    frame.ActiveAction.OnEnter(frame);
                    return frame.Project.GetActiveModel().Last();
                }
                // the point typed again on the previous one is refused; a chain back to its first point is closed, as a polyline, not as lines
                return (Make("MenuId.Constr.Polyline", "Polyline.Point", "0;0;0", "100;0;0", "100;0;0", "100;50;0"),
                        Make("MenuId.Constr.Polyline", "Polyline.Point", square), Make("MenuId.Constr.Line.RPoint", "Polyline.Point", square),
                        Make("MenuId.Constr.BSpline.Points", "BSpline.Point", "0;0;0", "30;20;0", "60;-10;0", "90;10;0"));
            });
            Assert.Equal(new[] { GeoPoint.Origin, new GeoPoint(100, 0, 0), new GeoPoint(100, 50, 0) }, Assert.IsType<Polyline>(polyline).Vertices);
            Assert.False(((Polyline)polyline).IsClosed);
            Assert.Equal(new[] { GeoPoint.Origin, new GeoPoint(100, 0, 0), new GeoPoint(100, 60, 0), new GeoPoint(0, 60, 0) }, Assert.IsType<Polyline>(closed).Vertices);
            Assert.True(((Polyline)closed).IsClosed);
            Line last = Assert.IsType<Line>(line);
            Assert.Equal((new GeoPoint(0, 60, 0), GeoPoint.Origin), (last.StartPoint, last.EndPoint));
            foreach (GeoPoint p in new[] { GeoPoint.Origin, new GeoPoint(30, 20, 0), new GeoPoint(60, -10, 0), new GeoPoint(90, 10, 0) })
                Assert.InRange(Assert.IsType<BSpline>(spline).DistanceTo(p), 0, 1e-6);
        }

        // each typed point keeps the Multiline going (it ended at the first with nothing), Enter makes the two
        // polylines 10 apart along the points
        [Fact]
        public void PointsTypedIntoTheActionPageMakeAMultiline()
        {
            var (going, made) = ui.Invoke(() =>
            {
                Assert.True(frame.OnCommand("MenuId.Constr.MultiLine"));
                var action = frame.ActiveAction;
                bool stays = true;
                foreach (string text in new[] { "1200;-300;0", "1400;-300;0", "1400;-400;0" })
                {
                    Nodes("Action").Select(n => (IPropertyEntry)n.Tag).Single(e => e.ResourceId == "MultiLine.Point").EndEdit(false, true, text);
                    stays &= frame.ActiveAction == action;
                }
                frame.ActiveAction.OnEnter(frame);
                return (stays, frame.Project.GetActiveModel().OfType<Polyline>().Select(p => p.Vertices).ToArray());
            });
            Assert.True(going);
            Assert.Equal(2, made.Length);
            Assert.Contains(new[] { new GeoPoint(1200, -295, 0), new GeoPoint(1405, -295, 0), new GeoPoint(1405, -400, 0) }, made);
            Assert.Contains(new[] { new GeoPoint(1200, -305, 0), new GeoPoint(1395, -305, 0), new GeoPoint(1395, -400, 0) }, made);
        }

        // two typed points make the construction line through both (the command ended with none)
        [Fact]
        public void TwoTypedPointsMakeATwoPointConstructionLine()
        {
            Line made = ui.Invoke(() =>
            {
                Assert.True(frame.OnCommand("MenuId.Constr.DraftLine.TwoPointAngle"));
                Nodes("Action").Select(n => (IPropertyEntry)n.Tag).Single(e => e.ResourceId == "DraftLine.StartPoint").EndEdit(false, true, "100;-980;0");
                Nodes("Action").Select(n => (IPropertyEntry)n.Tag).Single(e => e.ResourceId == "DraftLine.SecondPoint").EndEdit(false, true, "200;-880;0");
                return frame.Project.GetActiveModel().OfType<Line>().Skip(1).SingleOrDefault();
            });
            Assert.NotNull(made);
            // the line is cut at the view's edges: both its ends lie on y = x - 1080
            Assert.Equal(-1080.0, made.StartPoint.y - made.StartPoint.x, 6);
            Assert.Equal(-1080.0, made.EndPoint.y - made.EndPoint.x, 6);
        }

        [Fact]
        public void TheStandardFourViewsLookAsTheViewDirectionCommandsFrontTopRightAndIsometric()
        {
            var (panes, commands) = ui.Invoke(() =>
            {
                var host = new ModelViewportHost(frame, canvas);
                form.Controls.Add(host);
                Assert.True(host.ApplyStandardFourViews());
                (GeoVector, GeoVector) Axes(Projection p) => (p.ProjectionPlane.DirectionX, p.ProjectionPlane.DirectionY);
                var shown = host.ModelViews.Select(v => Axes(((IView)v).Projection)).ToArray();
                // the view direction commands on the active view: 正面, 平面, 右側面 and the isometric one from (1, 1, 1)
                var picked = new[] { "FromFront", "FromTop", "FromRight", "Isometric2" }.Select(d =>
                {
                    Assert.True(frame.OnCommand("MenuId.Projection.Direction." + d));
                    return Axes(frame.ActiveView.Projection);
                }).ToArray();
                return (shown, picked);
            });
            for (int i = 0; i < 4; i++)
            {
                Assert.True(Precision.SameDirection(commands[i].Item1, panes[i].Item1, false), "x of pane " + i);
                Assert.True(Precision.SameDirection(commands[i].Item2, panes[i].Item2, false), "y of pane " + i);
            }
        }

        [Fact]
        public void InsertOffersItsSourcesAndBlocksInTheListAndThePickedBlockIsPlacedByAClick()
        {
            var (sources, blocks, inserted) = ui.Invoke(() =>
            {
                Block block = Block.Construct();
                block.Name = "B1";
                block.Add(Line.TwoPoints(GeoPoint.Origin, new GeoPoint(10, 0, 0)));
                frame.Project.AddBlockDefinition(block);
                frame.SnapMode = 0;
                Assert.True(frame.OnCommand("MenuId.Insert"));
                // as a user: select the entry on the action page, open the list below the tree and pick a choice
                string[] Pick(string resourceId, int choice, bool withReturn = false)
                {
                    var page = (PropertyPage)explorer.GetPropertyPage("Action");
                    TreeView tree = page.Controls.OfType<TreeView>().Single();
                    tree.SelectedNode = tree.Nodes.Cast<TreeNode>().Single(n => ((IPropertyEntry)n.Tag).ResourceId == resourceId);
                    ComboBox list = page.Controls.OfType<ComboBox>().Single();
                    string[] offered = list.Items.Cast<string>().ToArray();
                    list.SelectedIndex = choice;
                    if (withReturn) typeof(Control).GetMethod("OnKeyDown", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic).Invoke(list, new object[] { new KeyEventArgs(Keys.Enter) });
                    else typeof(ComboBox).GetMethod("OnSelectionChangeCommitted", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic).Invoke(list, new object[] { EventArgs.Empty });
                    return offered;
                }
                // a file chosen as the source is kept for the next Insert, which asks for the file at once (cancelled
                // here); back to the drawing's blocks, the block list, locked while a file is the source, is offered
                string[] offeredSources = Pick("Insert.Source", 1);
                frame.ActiveAction.OnEscape(frame);
                var timer = new System.Windows.Forms.Timer { Interval = 100 };
                timer.Tick += (_, _) => Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Modal)?.Close();
                timer.Start();
                try { Assert.True(frame.OnCommand("MenuId.Insert")); }
                finally { timer.Dispose(); }
                Pick("Insert.Source", 0);
                // the block shown in the list is taken with Return
                string[] offeredBlocks = Pick("Insert.Block", 0, true);
                IView view = canvas.GetView();
                PointF at = view.Projection.ProjectF(new GeoPoint(60, -40, 0));
                var click = new RalveLin.Substitutes.MouseEventArgs(RalveLin.Substitutes.MouseButtons.Left, 1, (int)at.X, (int)at.Y, 0);
                view.OnMouseMove(click);
                view.OnMouseUp(click);
                return (offeredSources, offeredBlocks, frame.Project.GetActiveModel().OfType<BlockRef>().SingleOrDefault());
            });
            Assert.Equal(StringTable.GetString("Insert.Source.Values").Split('|').Skip(1), sources);
            Assert.Equal(new[] { "B1" }, blocks);
            Assert.NotNull(inserted);
            Assert.Equal("B1", inserted.ReferencedBlock.Name);
            Assert.InRange(inserted.GetExtent(0.0).Xmin, 59, 61);
        }

        // a typed insertion point goes on to the block still to be chosen, not into the optional scale rows
        [Fact]
        public void InsertWithATypedPointAsksForTheBlockAndInsertsItThere()
        {
            var (asked, inserted) = ui.Invoke(() =>
            {
                Block block = Block.Construct();
                block.Name = "PLATE";
                block.Add(Line.TwoPoints(GeoPoint.Origin, new GeoPoint(10, 0, 0)));
                frame.Project.AddBlockDefinition(block);
                Assert.True(frame.OnCommand("MenuId.Insert"));
                var page = (PropertyPage)explorer.GetPropertyPage("Action");
                TreeView tree = page.Controls.OfType<TreeView>().Single();
                tree.SelectedNode = tree.Nodes.Cast<TreeNode>().Single(n => ((IPropertyEntry)n.Tag).ResourceId == "Insert.InsertionPoint");
                TextBox box = page.Controls.OfType<TextBox>().Single();
                box.Text = "850; -650; 0";
                typeof(Control).GetMethod("OnKeyDown", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic).Invoke(box, new object[] { new KeyEventArgs(Keys.Enter) });
                string current = ((IPropertyEntry)tree.SelectedNode.Tag).ResourceId;
                ComboBox list = page.Controls.OfType<ComboBox>().Single();
                list.SelectedIndex = 0;
                typeof(ComboBox).GetMethod("OnSelectionChangeCommitted", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic).Invoke(list, new object[] { EventArgs.Empty });
                return (current, frame.Project.GetActiveModel().OfType<BlockRef>().SingleOrDefault());
            });
            Assert.Equal("Insert.Block", asked);
            Assert.NotNull(inserted);
            Assert.Equal(new GeoPoint(850, -650, 0), inserted.Insertion * GeoPoint.Origin);
        }

        // once a face or an edge is picked, the box below the tree takes the typed distance or radius: the box's top
        // face offset by 5, then an edge rounded by 4
        [Fact]
        public void OffsetFacesAndFilletTakeTheValueTypedAfterThePick()
        {
            var (offset, rounded) = ui.Invoke(() =>
            {
                TextBox box = ((PropertyPage)explorer.GetPropertyPage("Action")).Controls.OfType<TextBox>().Single();
                IView view = canvas.GetView();
                void PickAndType(GeoPoint p, string text)
                {
                    PointF at = view.Projection.ProjectF(p);
                    var click = new RalveLin.Substitutes.MouseEventArgs(RalveLin.Substitutes.MouseButtons.Left, 1, (int)at.X, (int)at.Y, 0);
                    view.OnMouseMove(click);
                    view.OnMouseUp(click);
                    box.Text = text;
                    typeof(Control).GetMethod("OnKeyDown", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic).Invoke(box, new object[] { new KeyEventArgs(Keys.Enter) });
                }
                Model model = frame.Project.GetActiveModel();
                Assert.True(frame.OnCommand("MenuId.Face.Offset"));
                PickAndType(new GeoPoint(30, 30, 20), "5");
                double v = model.OfType<Solid>().Single().Volume(1e-6);
                Assert.True(frame.OnCommand("MenuId.Fillet"));
                PickAndType(new GeoPoint(30, 20, 25), "4");
                frame.ActiveAction.OnEnter(frame);
                return (v, model.OfType<Solid>().Single().Volume(1e-6));
            });
            Assert.Equal(10000, offset, 6);
            Assert.Equal(10000 - (1 - Math.PI / 4) * 16 * 20, rounded, 6);
        }

        // Mirror's copy changed with the keys in the closed list (Mono commits no such change) is taken, and the page goes on
        // to the axis: the points typed into the box next make it, the circle is copied
        [Fact]
        public void ACopyChosenWithTheKeysIsTakenAndThePointsTypedNextMakeTheAxis()
        {
            Ellipse[] circles = ui.Invoke(() =>
            {
                Ellipse circle = Ellipse.Construct();
                circle.SetCirclePlaneCenterRadius(Plane.XYPlane, new GeoPoint(40, 100, 0), 15);
                frame.Project.GetActiveModel().Add(circle);
                frame.SelectedObjects = new GeoObjectList(circle);
                Assert.True(frame.OnCommand("MenuId.Object.Reflect"));
                var page = (PropertyPage)explorer.GetPropertyPage("Action");
                TreeView tree = page.Controls.OfType<TreeView>().Single();
                tree.SelectedNode = tree.Nodes.Cast<TreeNode>().Single(n => ((IPropertyEntry)n.Tag).ResourceId == "Transform.Copy");
                page.Controls.OfType<ComboBox>().Single().SelectedIndex = 1; // Down: する
                TextBox box = page.Controls.OfType<TextBox>().Single();
                foreach (string point in new[] { "60; 0; 0", "60; 10; 0" })
                {
                    box.Text = point;
                    typeof(Control).GetMethod("OnKeyDown", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic).Invoke(box, new object[] { new KeyEventArgs(Keys.Enter) });
                }
                return frame.Project.GetActiveModel().OfType<Ellipse>().ToArray();
            });
            Assert.Equal(new[] { 40.0, 80.0 }, circles.Select(c => Math.Round(c.Center.x, 6)).OrderBy(x => x));
        }

        // a tag typed into an attribute definition goes on to the optional prompt row, not past it to the position
        [Fact]
        public void AttributeDefinitionTypedInTurnGoesOnFromTheTagToThePrompt()
        {
            string asked = ui.Invoke(() =>
            {
                Assert.True(frame.OnCommand("MenuId.Constr.Block.AttributeDefinition"));
                var page = (PropertyPage)explorer.GetPropertyPage("Action");
                TextBox box = page.Controls.OfType<TextBox>().Single();
                box.Text = "PARTNO";
                typeof(Control).GetMethod("OnKeyDown", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic).Invoke(box, new object[] { new KeyEventArgs(Keys.Enter) });
                return ((IPropertyEntry)page.Controls.OfType<TreeView>().Single().SelectedNode.Tag).ResourceId;
            });
            Assert.Equal("Block.Attribute.Prompt", asked);
        }

        // a base point typed before the name goes back to the name still to be given, not into the optional parts-list rows after it
        [Fact]
        public void CreateBlockWithTheBasePointTypedFirstAsksForTheName()
        {
            string asked = ui.Invoke(() =>
            {
                frame.SelectedObjects = new GeoObjectList(frame.Project.GetActiveModel().OfType<Line>().First());
                Assert.True(frame.OnCommand("MenuId.Block"));
                var page = (PropertyPage)explorer.GetPropertyPage("Action");
                TreeView tree = page.Controls.OfType<TreeView>().Single();
                tree.SelectedNode = tree.Nodes.Cast<TreeNode>().Single(n => ((IPropertyEntry)n.Tag).ResourceId == "Block.Command.BasePoint");
                TextBox box = page.Controls.OfType<TextBox>().Single();
                box.Text = "600; -550; 0";
                typeof(Control).GetMethod("OnKeyDown", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic).Invoke(box, new object[] { new KeyEventArgs(Keys.Enter) });
                return ((IPropertyEntry)tree.SelectedNode.Tag).ResourceId;
            });
            Assert.Equal("Block.Command.Name", asked);
        }

        [Fact]
        public void AValueConfirmedWithEnterIsTakenAlsoWhenItIsTheValueShown()
        {
            Dimension made = ui.Invoke(() =>
            {
                Assert.True(frame.OnCommand("MenuId.Constr.Sloping.Dimension"));
                var page = (PropertyPage)explorer.GetPropertyPage("Action");
                TreeView tree = page.Controls.OfType<TreeView>().Single();
                TextBox box = page.Controls.OfType<TextBox>().Single();
                // as a user: select the row, type into the box below the tree (or keep the text it shows) and press Enter
                void Type(int row, string text)
                {
                    tree.SelectedNode = tree.Nodes[row];
                    box.Text = text ?? box.Text;
                    typeof(Control).GetMethod("OnKeyDown", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic).Invoke(box, new object[] { new KeyEventArgs(Keys.Enter) });
                }
                Type(0, null);
                Type(1, "200; 200; 0");
                Type(2, "100; 0; 0");
                return frame.Project.GetActiveModel().OfType<Dimension>().SingleOrDefault();
            });
            Assert.NotNull(made);
            Assert.Equal(GeoPoint.Origin, made.GetPoint(0));
            Assert.Equal(new GeoPoint(200, 200, 0), made.GetPoint(1));
        }

        // a value typed into the box below the tree with no row clicked goes to the command's current input: a point, and
        // after the command repeats another; the circle's centre, then its radius; a construction line's angle, then the point
        // it goes through; Fillet's first curve takes no typed value
        [Fact]
        public void AValueTypedWithNoRowClickedGoesToTheCommandsCurrentInput()
        {
            var (points, circle, draft, filletBoxReadOnly) = ui.Invoke(() =>
            {
                TextBox box = ((PropertyPage)explorer.GetPropertyPage("Action")).Controls.OfType<TextBox>().Single();
                void Type(string text)
                {
                    box.Text = text;
                    typeof(Control).GetMethod("OnKeyDown", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic).Invoke(box, new object[] { new KeyEventArgs(Keys.Enter) });
                }
                Assert.True(frame.OnCommand("MenuId.Constr.Point"));
                Type("700; -300; 0");
                Type("800; -300; 0");
                frame.ActiveAction.OnEscape(frame);
                Assert.True(frame.OnCommand("MenuId.Constr.Circle.CenterRadius"));
                Type("500; -400; 0");
                Type("30");
                Assert.True(frame.OnCommand("MenuId.Constr.DraftLine.Angle"));
                Type("30");
                Type("300; -300; 0");
                frame.ActiveAction.OnEscape(frame);
                Assert.True(frame.OnCommand("MenuId.Fillet"));
                Model model = frame.Project.GetActiveModel();
                return (model.OfType<RalveLin.GeoObject.Point>().Select(p => p.Location).ToArray(), model.OfType<Ellipse>().SingleOrDefault(), model.OfType<Line>().Skip(1).SingleOrDefault(), box.ReadOnly);
            });
            Assert.Equal(new[] { new GeoPoint(700, -300, 0), new GeoPoint(800, -300, 0) }, points);
            Assert.NotNull(circle);
            Assert.Equal(new GeoPoint(500, -400, 0), circle.Center);
            Assert.Equal(30.0, circle.Radius, 9);
            Assert.NotNull(draft);
            Assert.Equal(0.0, draft.DistanceTo(new GeoPoint(300, -300, 0)), 6);
            Assert.Equal(Math.Tan(Math.PI / 6), (draft.EndPoint.y - draft.StartPoint.y) / (draft.EndPoint.x - draft.StartPoint.x), 9);
            Assert.True(filletBoxReadOnly);
        }

        // the layer manager's changes, each made in its own undo frame as the dialog makes them (new layer shown, hidden,
        // locked, renamed with a colour, made current), and the layer bar's current-only, are each one undo step that a
        // redo makes again (before, the layer lists, layers and views noted no undo)
        [Fact]
        public void EachLayerChangeIsOneUndoStep()
        {
            var states = ui.Invoke(() =>
            {
                Project project = frame.Project;
                ModelView view = Assert.IsType<ModelView>(canvas.GetView());
                Attribute.Layer zero = project.LayerList.Current;
                var layer = new Attribute.Layer("L1");
                string State() => string.Join(",", project.LayerList.Select(l => l.Name + (view.IsLayerVisible(l) ? "+" : "-") + (l.Locked ? "L" : "") + (l.ColorDef?.Name ?? "") + (ReferenceEquals(l, project.LayerList.Current) ? "*" : "")));
                var changes = new Action[]
                {
                    () => { project.LayerList.Add(layer); view.SetLayerVisibility(layer, true); },
                    () => view.SetLayerVisibility(layer, false),
                    () => layer.Locked = true,
                    () => { layer.Name = "LG1"; layer.ColorDef = project.ColorList.GetCadForegroundColor(); },
                    () => { project.LayerList.Current = layer; view.SetLayerVisibility(layer, true); layer.Locked = false; },
                    () => frame.OnCommand("MenuId.Layer.ShowCurrentOnly"),
                };
                var result = new List<string>();
                foreach (Action change in changes)
                {
                    string before = State();
                    using (project.Undo.UndoFrame) change();
                    string after = State();
                    project.Undo.UndoLastStep();
                    result.Add(before + " | " + State());
                    project.Undo.RedoLastStep();
                    result.Add(after + " | " + State());
                }
                return result;
            });
            Assert.All(states, pair => Assert.Equal(pair.Split(" | ")[0], pair.Split(" | ")[1]));
        }

        // a shortcut key pressed with the focus on a drop-down list (the toolbar's colour box after a pick) goes to the
        // shortcuts; in an editable combo it stays with the box
        [Fact]
        public void AShortcutKeyOnADropDownListGoesToTheShortcuts()
        {
            var got = ui.Invoke(() =>
            {
                var keys = new List<string>();
                var filter = new CadKeyMessageFilter(() => form, () => true, frame, explorer) { ShortcutHandler = (key, held) => { keys.Add(key.ToString()); return true; } };
                var list = new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList };
                var editable = new ComboBox { DropDownStyle = ComboBoxStyle.DropDown };
                form.Controls.Add(list);
                form.Controls.Add(editable);
                foreach (ComboBox box in new[] { list, editable })
                {
                    Message m = Message.Create(box.Handle, 0x100, (IntPtr)(int)Keys.Z, (IntPtr)0x00000001);
                    filter.PreFilterMessage(ref m);
                }
                // a dropped-down list keeps its keys, Escape too, which closes it and leaves the command
                list.Items.Add("a");
                list.DroppedDown = true;
                Assert.True(frame.OnCommand("MenuId.Constr.Circle.CenterRadius"));
                foreach (Keys key in new[] { Keys.Z, Keys.Escape })
                {
                    Message m = Message.Create(list.Handle, 0x100, (IntPtr)(int)key, (IntPtr)0x00000001);
                    filter.PreFilterMessage(ref m);
                }
                list.DroppedDown = false;
                keys.Add(frame.ActiveAction.GetID());
                return keys;
            });
            Assert.Equal(new[] { "Z", "Constr.Circle.CenterRadius" }, got);
        }

        // after a command ended on a value typed into the action page's box, a shortcut key pressed there goes to the
        // shortcuts, and the emptied box takes no text
        [Fact]
        public void AShortcutKeyInTheValueBoxAfterTheCommandEndedGoesToTheShortcuts()
        {
            var got = ui.Invoke(() =>
            {
                var keys = new List<string>();
                var filter = new CadKeyMessageFilter(() => form, () => true, frame, explorer) { ShortcutHandler = (key, held) => { keys.Add(key.ToString()); return true; } };
                TextBox box = ((PropertyPage)explorer.GetPropertyPage("Action")).Controls.OfType<TextBox>().Single();
                Assert.True(frame.OnCommand("MenuId.Constr.Circle.CenterRadius"));
                foreach (string text in new[] { "300; -50; 0", "15" })
                {
                    box.Text = text;
                    typeof(Control).GetMethod("OnKeyDown", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic).Invoke(box, new object[] { new KeyEventArgs(Keys.Enter) });
                }
                Message m = Message.Create(box.Handle, 0x100, (IntPtr)(int)Keys.Z, (IntPtr)0x00000001);
                filter.PreFilterMessage(ref m);
                keys.Add(frame.ActiveAction.GetID() + "|" + box.ReadOnly);
                return keys;
            });
            Assert.Equal(new[] { "Z", "SelectObjects|True" }, got);
        }

        // Escape with the focus on the action page: on its tree it ends the running command; in the value box the first
        // gives back the shown value and the second ends the command, also with no entry selected
        [Fact]
        public void EscapeOnTheActionPageEndsTheRunningCommand()
        {
            var (afterTree, restored, afterFirst, afterSecond, noEntry) = ui.Invoke(() =>
            {
                var filter = new CadKeyMessageFilter(() => form, () => true, frame, explorer);
                var page = (PropertyPage)explorer.GetPropertyPage("Action");
                TreeView tree = page.Controls.OfType<TreeView>().Single();
                TextBox box = page.Controls.OfType<TextBox>().Single();
                Assert.True(frame.OnCommand("MenuId.Constr.Circle.CenterRadius"));
                Message m = Message.Create(tree.Handle, 0x100, (IntPtr)(int)Keys.Escape, (IntPtr)0x40000001);
                filter.PreFilterMessage(ref m);
                string tree1 = frame.ActiveAction.GetID();
                Assert.True(frame.OnCommand("MenuId.Constr.Circle.CenterRadius"));
                void Escape() => typeof(Control).GetMethod("OnKeyDown", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic).Invoke(box, new object[] { new KeyEventArgs(Keys.Escape) });
                box.Text = "abc";
                Escape();
                Escape();
                string noEntry1 = box.Text + "|" + frame.ActiveAction.GetID();
                Assert.True(frame.OnCommand("MenuId.Constr.Circle.CenterRadius"));
                tree.SelectedNode = tree.Nodes[0];
                box.Text = "abc";
                Escape();
                var result = (tree1, box.Text, frame.ActiveAction.GetID(), "", noEntry1);
                Escape();
                result.Item4 = frame.ActiveAction.GetID();
                return result;
            });
            Assert.Equal("SelectObjects", afterTree);
            Assert.Equal("0; 0; 0", restored);
            Assert.Equal("Constr.Circle.CenterRadius", afterFirst);
            Assert.Equal("SelectObjects", afterSecond);
            Assert.Equal("|SelectObjects", noEntry);
        }

        [Fact]
        public void SaveWritesTheDrawingThatOpenReadsBackAndNewStartsAnEmptyOne()
        {
            string file = System.IO.Path.Combine(System.IO.Path.GetTempPath(), System.IO.Path.GetRandomFileName() + ".jdc");
            try
            {
                int count = ui.Invoke(() =>
                {
                    frame.Project.FileName = file;
                    Assert.True(frame.OnCommand("MenuId.File.Save"));
                    Assert.False(frame.Project.IsModified);
                    Assert.True(frame.OnCommand("MenuId.File.New"));
                    Assert.Empty(frame.Project.GetActiveModel());
                    Assert.True(frame.OpenProjectFile(file, false, false));
                    return frame.Project.GetActiveModel().Count;
                });
                Assert.Equal(2, count);
            }
            finally { System.IO.File.Delete(file); }
        }

        [Fact]
        public void ADxfDrawingOpensWithItsObjectsInTheMiddleOfTheCanvasAndAJdcSavedAfterZoomingWithThatView()
        {
            string file = System.IO.Path.Combine(System.IO.Path.GetTempPath(), System.IO.Path.GetRandomFileName());
            // a line (0,0)-(400,300) and a circle c(200,150) r80
            System.IO.File.WriteAllText(file + ".dxf", string.Join("\n", "0", "SECTION", "2", "ENTITIES", "0", "LINE", "8", "0", "10", "0", "20", "0", "30", "0", "11", "400", "21", "300", "31", "0",
                "0", "CIRCLE", "8", "0", "10", "200", "20", "150", "30", "0", "40", "80", "0", "ENDSEC", "0", "EOF"));
            try
            {
                var (corners, client, zoomed, reopened) = ui.Invoke(() =>
                {
                    Assert.True(frame.OpenProjectFile(file + ".dxf", false, false));
                    Projection shown = frame.ActiveView.Projection;
                    GeoPoint2D[] seen = new[] { new GeoPoint(0, 0, 0), new GeoPoint(400, 300, 0) }.Select(p => shown.WorldToWindow(p)).ToArray();
                    Assert.True(frame.OnCommand("MenuId.Zoom.DetailPlus"));
                    frame.ActiveView.Projection.GetPlacement(out double f, out double dx, out double dy);
                    Assert.True(frame.Project.WriteToFile(file + ".jdc"));
                    Assert.True(frame.OpenProjectFile(file + ".jdc", false, false));
                    frame.ActiveView.Projection.GetPlacement(out double f2, out double dx2, out double dy2);
                    return (seen, canvas.ClientRectangle, (f, dx, dy), (f2, dx2, dy2));
                });
                Assert.All(corners, p => Assert.True(client.Contains((int)p.x, (int)p.y), p.ToString()));
                Assert.Equal(client.Left + client.Width / 2.0, (corners[0].x + corners[1].x) / 2.0, 0);
                Assert.Equal(client.Top + client.Height / 2.0, (corners[0].y + corners[1].y) / 2.0, 0);
                Assert.Equal(zoomed, reopened);
            }
            finally { System.IO.File.Delete(file + ".dxf"); System.IO.File.Delete(file + ".jdc"); }
        }

        [Fact]
        public void SaveAsJsonDrawingWithANameWithoutExtensionWritesTheJsonDrawingExtension()
        {
            string bare = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "lay" + Guid.NewGuid().ToString("N"));
            try
            {
                string saved = ui.Invoke(() =>
                {
                    // fills in the save dialog from inside its modal loop, as a user choosing the JSON type and typing a bare name
                    var timer = new System.Windows.Forms.Timer { Interval = 100 };
                    timer.Tick += (_, _) =>
                    {
                        Form dialog = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Modal);
                        if (dialog == null) return;
                        timer.Stop();
                        ComboBox[] boxes = UiThread.AllControls(dialog).OfType<ComboBox>().ToArray();
                        boxes.Single(b => b.Items.Contains("JSON 図面 (*.jdc.json)")).SelectedIndex = 1;
                        boxes.Single(b => b.DropDownStyle == ComboBoxStyle.DropDown).Text = bare;
                        ((Button)dialog.AcceptButton).PerformClick();
                    };
                    timer.Start();
                    try { Assert.True(frame.OnCommand("MenuId.File.Save.As")); }
                    finally { timer.Dispose(); }
                    return frame.Project.FileName;
                });
                Assert.Equal(bare + ".jdc.json", saved);
                Assert.True(System.IO.File.Exists(saved));
            }
            finally { System.IO.File.Delete(bare + ".jdc.json"); System.IO.File.Delete(bare + ".json"); }
        }

        [Fact]
        public void AnOpenedDrawingsLayoutsGetTheirLayoutViewsInPlaceOfTheOldOnes()
        {
            string file = System.IO.Path.Combine(System.IO.Path.GetTempPath(), System.IO.Path.GetRandomFileName() + ".jdc.json");
            try
            {
                var (shown, layout) = ui.Invoke(() =>
                {
                    // a layout made as layout.create makes it: in the project, its view attached to the frame
                    Layout made = new Layout(frame.Project) { Name = "A4" };
                    frame.Project.AddLayout(made);
                    frame.AddView(new LayoutView(made, frame.Project));
                    Assert.True(frame.Project.WriteToFile(file));
                    Assert.True(frame.OpenProjectFile(file, false, false));
                    return (frame.AllViews.OfType<LayoutView>().ToArray(), frame.Project.GetLayout(0));
                });
                Assert.Same(layout, Assert.Single(shown).Layout);
            }
            finally { System.IO.File.Delete(file); }
        }

        [Fact]
        public void ALayoutShowsTheSelectedObjectsOfItsSheetButNotTheSelectedBoxOfTheModel()
        {
            var (modelBox, sheetLine) = ui.Invoke(() =>
            {
                // the box (model 20..40) selected in the model view, then a layout with a line at paper y 100 shown
                Solid box = frame.Project.GetActiveModel().OfType<Solid>().Single();
                frame.SelectedObjects = new GeoObjectList(box);
                Layout layout = new Layout(frame.Project) { Name = "N1", PaperWidth = 297, PaperHeight = 210 };
                Line line = Line.MakeLine(new GeoPoint(100, 100, 0), new GeoPoint(200, 100, 0));
                layout.PaperModel.Add(line);
                frame.Project.AddLayout(layout);
                LayoutView sheet = new LayoutView(layout, frame.Project);
                frame.AddView(sheet);
                frame.ActiveView = sheet;
                // painted in the selection colour (yellow) within 2 pixels of the paper point
                bool Selected(GeoPoint p)
                {
                    using (Bitmap shown = new Bitmap(canvas.Width, canvas.Height))
                    {
                        canvas.DrawToBitmap(shown, new Rectangle(0, 0, shown.Width, shown.Height));
                        PointF pixel = sheet.Projection.ProjectF(p);
                        return (from dx in Enumerable.Range(-2, 5) from dy in Enumerable.Range(-2, 5) select shown.GetPixel((int)pixel.X + dx, (int)pixel.Y + dy)).Any(c => c.R > 150 && c.G > 150 && c.B < 100);
                    }
                }
                bool atBox = Selected(new GeoPoint(30, 30, 0));
                frame.SelectedObjects = new GeoObjectList(line);
                return (atBox, Selected(new GeoPoint(150, 100, 0)));
            });
            Assert.False(modelBox, "the model's box, its x and y taken for paper millimetres");
            Assert.True(sheetLine, "the sheet's own line");
        }

        [Fact]
        public void OnASheetTheEditCommandsActOnTheSheetsSelectionAloneAndUndoBringsADeletedLineBack()
        {
            var (onSheet, boxKept, deleted, undone, backInModel) = ui.Invoke(() =>
            {
                // the box selected in the model view, then a layout with a line on its paper activated
                Solid box = frame.Project.GetActiveModel().OfType<Solid>().Single();
                frame.SelectedObjects = new GeoObjectList(box);
                Layout layout = new Layout(frame.Project) { Name = "N1" };
                Line line = Line.MakeLine(new GeoPoint(100, 100, 0), new GeoPoint(200, 100, 0));
                layout.PaperModel.Add(line);
                frame.Project.AddLayout(layout);
                IView modelView = frame.ActiveView;
                frame.AddView(new LayoutView(layout, frame.Project));
                frame.ActiveView = frame.AllViews.OfType<LayoutView>().Single();
                int selected = frame.SelectedObjects.Count;
                frame.OnCommand("MenuId.Object.Delete");
                bool kept = frame.Project.GetActiveModel().Contains(box);
                frame.SelectedObjects = new GeoObjectList(line);
                frame.OnCommand("MenuId.Object.Delete");
                bool gone = !layout.PaperModel.Contains(line);
                frame.OnCommand("MenuId.Edit.Undo");
                bool back = layout.PaperModel.Contains(line);
                frame.SelectedObjects = new GeoObjectList(line);
                frame.ActiveView = modelView;
                return (selected, kept, gone, back, frame.SelectedObjects.Count);
            });
            Assert.Equal(0, onSheet);
            Assert.True(boxKept, "Delete on the sheet took the model's box");
            Assert.True(deleted);
            Assert.True(undone, "Ctrl+Z brings the sheet's line back");
            Assert.Equal(0, backInModel);
        }

        [Fact]
        public void OpeningAnSvgFileThatIsNoXmlFailsAndKeepsTheDrawing()
        {
            string file = System.IO.Path.Combine(System.IO.Path.GetTempPath(), System.IO.Path.GetRandomFileName() + ".svg");
            System.IO.File.WriteAllText(file, "<svg xmlns=\"http://www.w3.org/2000/svg\"><line x1=\"0\"</svg");
            try
            {
                Project before = ui.Invoke(() => frame.Project);
                Assert.False(ui.Invoke(() => frame.OpenProjectFile(file, false, false)));
                Assert.Same(before, ui.Invoke(() => frame.Project));
            }
            finally { System.IO.File.Delete(file); }
        }

        [Fact]
        public void AfterTheBlockEditorWasClosedAChangedDrawingStillAsksToBeSavedAndCancelKeepsIt()
        {
            var (kept, asked) = ui.Invoke(() =>
            {
                string question = null;
                // as a user: close the shown editor, answer No to saving the block, then Cancel to saving the drawing
                var timer = new System.Windows.Forms.Timer { Interval = 100 };
                timer.Tick += (_, _) =>
                {
                    Form dialog = Application.OpenForms.Cast<Form>().LastOrDefault(f => f.Modal);
                    if (dialog is DynamicBlockEditorForm editor) { if (UiThread.AllControls(editor).OfType<CadCanvas>().Any(c => c.Frame != null)) editor.BeginInvoke(new Action(editor.Close)); }
                    else if (dialog?.Text == DialogText.Get("ブロックエディター")) dialog.DialogResult = DialogResult.No;
                    else if (dialog != null) { question = dialog.Text; dialog.DialogResult = DialogResult.Cancel; }
                };
                timer.Start();
                try
                {
                    frame.Project.IsModified = true;
                    DynamicBlockEditorForm.Open(frame, true);
                    return (!frame.Project.SaveModified(), question);
                }
                finally { timer.Dispose(); }
            });
            Assert.True(kept);
            Assert.Equal(DialogText.Get("新規図面"), asked);
        }

        [Fact]
        public void APolarStretchAsksForTheFrameThenTheObjectsAndStretchesTheFramedEndOfTheLine()
        {
            var (asked, extent) = ui.Invoke(() =>
            {
                var session = new DynamicBlockEditSession(frame.Project, null, new GeoObjectList(frame.Project.GetActiveModel().OfType<Line>().First()), frame.Project.GetActiveModel());
                session.PutParameter(new DynamicParameterSettings { Kind = DynamicParameterKind.Polar, Label = "極方向", Second = new GeoPoint(100, 0, 0) });
                // as a user: 極ストレッチ, the first choice, and its settings as they are
                var timer = new System.Windows.Forms.Timer { Interval = 100 };
                timer.Tick += (_, _) =>
                {
                    Form dialog = Application.OpenForms.Cast<Form>().LastOrDefault(f => f.Modal);
                    if (dialog is DynamicTextForm choice) UiThread.AllControls(choice).OfType<ListBox>().Single().SelectedIndex = 0;
                    if (dialog is DynamicTextForm or DynamicActionForm) ((Button)dialog.AcceptButton).PerformClick();
                };
                timer.Start();
                IFrame previous = FrameImpl.MainFrame;
                using var editor = new DynamicBlockEditorForm(frame, session);
                try
                {
                    editor.Show();
                    Application.DoEvents();
                    Button add = UiThread.AllControls(editor).OfType<Button>().Single(b => b.Text == "+ 動作");
                    TabPage page = UiThread.AllControls(editor).OfType<TabPage>().Single(p => p.Contains(add));
                    ((TabControl)page.Parent).SelectedTab = page;
                    add.PerformClick();
                    CadCanvas drawing = UiThread.AllControls(editor).OfType<CadCanvas>().Single();
                    IView view = drawing.GetView();
                    string action = drawing.Frame.ActiveAction.GetID();
                    void Click(GeoPoint point)
                    {
                        PointF at = view.Projection.ProjectF(point);
                        var click = new RalveLin.Substitutes.MouseEventArgs(RalveLin.Substitutes.MouseButtons.Left, 1, (int)at.X, (int)at.Y, 0);
                        view.OnMouseMove(click);
                        view.OnMouseDown(click);
                        view.OnMouseUp(click);
                    }
                    // the frame round the end at (100,0), then the line, then Enter
                    Click(new GeoPoint(90, -10, 0));
                    Click(new GeoPoint(110, 10, 0));
                    Application.DoEvents();
                    Click(new GeoPoint(50, 0, 0));
                    drawing.Frame.ActiveAction.OnEnter(drawing.Frame);
                    BlockRef placed = session.PrepareSave().Apply();
                    placed.SetDynamicBlockValue(placed.DynamicBlockValues.Single(v => v.Label == "極方向").Key, "80");
                    return (action, placed.GetBoundingCube());
                }
                finally { timer.Dispose(); FrameImpl.MainFrame = previous; }
            });
            Assert.StartsWith("DynamicBlock.Editor.Points", asked);
            Assert.Equal(0, extent.Xmin, 6);
            Assert.Equal(80, extent.Xmax, 6);
        }

        // a lookup shown in the block editor: the mouse leaving the drawing is offered to its marker's handler too
        [Fact]
        public void TheMouseLeavesTheBlockEditorsDrawingWhileALookupIsShown()
        {
            ui.Invoke(() =>
            {
                var session = new DynamicBlockEditSession(frame.Project, null, new GeoObjectList(frame.Project.GetActiveModel().OfType<Line>().First()), frame.Project.GetActiveModel());
                session.PutParameter(new DynamicParameterSettings { Kind = DynamicParameterKind.Lookup, Label = "サイズ", First = new GeoPoint(0, 20, 0) });
                IFrame previous = FrameImpl.MainFrame;
                using var editor = new DynamicBlockEditorForm(frame, session);
                try
                {
                    editor.Show();
                    Application.DoEvents();
                    UiThread.AllControls(editor).OfType<CadCanvas>().Single().GetView().OnMouseLeave(EventArgs.Empty);
                }
                finally { FrameImpl.MainFrame = previous; }
                return 0;
            });
        }

        [Fact]
        public void AfterItsColumnsAreSetTheLookupTableTakesRowsAndTheChosenRowSetsTheInput()
        {
            string value = ui.Invoke(() =>
            {
                var session = new DynamicBlockEditSession(frame.Project, null, new GeoObjectList(frame.Project.GetActiveModel().OfType<Line>().First()), frame.Project.GetActiveModel());
                session.PutParameter(new DynamicParameterSettings { Kind = DynamicParameterKind.Distance, Label = "X", Second = new GeoPoint(100, 0, 0) });
                int lookup = session.PutParameter(new DynamicParameterSettings { Kind = DynamicParameterKind.Lookup, Label = "サイズ", First = new GeoPoint(0, 20, 0) });
                DynamicLookupSettings table = session.GetLookup(lookup);
                // a refusal is answered and leaves the table unsaved
                var timer = new System.Windows.Forms.Timer { Interval = 100 };
                timer.Tick += (_, _) => { Form refusal = Application.OpenForms.Cast<Form>().LastOrDefault(f => f.Modal); if (refusal != null) refusal.DialogResult = DialogResult.OK; };
                timer.Start();
                using var dialog = new DynamicLookupForm(table, session.LookupInputs, () => session.PutLookup(table));
                try
                {
                    dialog.Show();
                    Application.DoEvents();
                    // as a user: a click into the table, X ticked, 列の設定… pressed, then the rows typed in
                    DataGridView grid = UiThread.AllControls(dialog).OfType<DataGridView>().Single();
                    grid.CurrentCell = grid.Rows[0].Cells[0];
                    UiThread.AllControls(dialog).OfType<CheckedListBox>().First().SetItemChecked(0, true);
                    UiThread.AllControls(dialog).OfType<Button>().Single(b => b.Text == "列の設定...").PerformClick();
                    grid.Rows.Add("S", "20");
                    grid.Rows.Add("L", "60");
                    ((Button)dialog.AcceptButton).PerformClick();
                }
                finally { timer.Dispose(); }
                BlockRef placed = session.PrepareSave().Apply();
                placed.SetDynamicBlockValue(placed.DynamicBlockValues.Single(v => v.Label == "サイズ").Key, "L");
                return placed.DynamicBlockValues.Single(v => v.Label == "X").Value;
            });
            Assert.Equal("60", value);
        }

        // a stored lookup table whose input column names a parameter the block no longer has: its dialog opens, the column
        // shown by its key
        [Fact]
        public void TheLookupTableOfAnInputTheBlockNoLongerHasOpens()
        {
            string header = ui.Invoke(() =>
            {
                var session = LineBlock();
                using var dialog = new DynamicLookupForm(new DynamicLookupSettings { InputKeys = new[] { "99:Distance" } }, session.LookupInputs, () => { });
                return UiThread.AllControls(dialog).OfType<DataGridView>().Single().Columns[1].HeaderText;
            });
            Assert.Equal("99:Distance", header);
        }

        /// <summary>The session of a block made of the drawing's line, as the block editor opens it for the line selected.</summary>
        private DynamicBlockEditSession LineBlock() => new DynamicBlockEditSession(frame.Project, null, new GeoObjectList(frame.Project.GetActiveModel().OfType<Line>().First()), frame.Project.GetActiveModel());

        /// <summary>Presses the mouse at <paramref name="from"/>, moves it to <paramref name="to"/> and lets go there, in the canvas' view.</summary>
        private void Drag(GeoPoint from, GeoPoint to)
        {
            IView view = canvas.GetView();
            RalveLin.Substitutes.MouseEventArgs At(GeoPoint point) { PointF p = view.Projection.ProjectF(point); return new RalveLin.Substitutes.MouseEventArgs(RalveLin.Substitutes.MouseButtons.Left, 1, (int)Math.Round(p.X), (int)Math.Round(p.Y), 0); }
            view.OnMouseDown(At(from));
            view.OnMouseMove(At(to));
            view.OnMouseUp(At(to));
        }

        // a distance D (increment 10) along the line stretching its end, on a selected reference: its grip dragged 30 further
        [Fact]
        public void ADistanceGripDraggedFurtherAlongItLengthensTheReferenceAsOneUndoStepAndThePageShowsIt()
        {
            var (value, end, shown, undone) = ui.Invoke(() =>
            {
                var session = LineBlock();
                int d = session.PutParameter(new DynamicParameterSettings { Kind = DynamicParameterKind.Distance, Label = "D", Second = new GeoPoint(100, 0, 0), Increment = 10 });
                session.AddAction(d, DynamicActionKind.Stretch, session.Geometry.OfType<Line>().ToArray(), new BoundingRect(90, -10, 110, 10));
                BlockRef placed = session.PrepareSave().Apply();
                frame.SelectedObjects = new GeoObjectList(placed);
                Drag(new GeoPoint(100, 0, 0), new GeoPoint(130, 1, 0));
                var result = (placed.DynamicBlockValues.Single().Value, placed.GetBoundingCube().Xmax, Nodes("Action").First().Nodes[0].Text, "");
                frame.OnCommand("MenuId.Edit.Undo");
                return result with { Item4 = placed.DynamicBlockValues.Single().Value };
            });
            Assert.Equal("130", value);
            Assert.Equal(130, end, 6);
            Assert.Equal("D: 130", shown);
            Assert.Equal("100", undone);
        }

        // a polar PD/PA (30 at 0°, steps 10 and 15°) and an XY (20, 20 from (0,-40), steps 10): its grip turned a quarter, X's and Y's dragged
        [Fact]
        public void APolarGripTurnedAQuarterAddsNinetyDegreesAndTheXYGripsMoveXAndY()
        {
            double[] values = ui.Invoke(() =>
            {
                var session = LineBlock();
                session.PutParameter(new DynamicParameterSettings { Kind = DynamicParameterKind.Polar, Label = "PD", SecondaryLabel = "PA", Second = new GeoPoint(30, 0, 0), Increment = 10, SecondaryIncrement = 15 });
                session.PutParameter(new DynamicParameterSettings { Kind = DynamicParameterKind.XY, Label = "X", SecondaryLabel = "Y", First = new GeoPoint(0, -40, 0), Second = new GeoPoint(20, -20, 0), Increment = 10, SecondaryIncrement = 10 });
                BlockRef placed = session.PrepareSave().Apply();
                frame.SelectedObjects = new GeoObjectList(placed);
                Drag(new GeoPoint(30, 0, 0), new GeoPoint(1, 29, 0));
                Drag(new GeoPoint(20, -40, 0), new GeoPoint(41, -41, 0));
                Drag(new GeoPoint(0, -20, 0), new GeoPoint(1, -11, 0));
                return placed.DynamicBlockValues.Select(v => double.Parse(v.Value, System.Globalization.CultureInfo.InvariantCulture)).ToArray();
            });
            Assert.Equal(new[] { 30.0, 90, 40, 30 }, values.Select(v => Math.Round(v, 6)));
        }

        // a flip F, a distance D and a visibility V whose state B shows F's grip only
        [Fact]
        public void InTheStateThatHidesItDsGripTakesNoDragAndAClickOnTheFlipGripFlips()
        {
            var (distance, flip) = ui.Invoke(() =>
            {
                var session = LineBlock();
                session.PutParameter(new DynamicParameterSettings { Kind = DynamicParameterKind.Distance, Label = "D", Second = new GeoPoint(100, 0, 0) });
                int f = session.PutParameter(new DynamicParameterSettings { Kind = DynamicParameterKind.Flip, Label = "F", First = new GeoPoint(50, 20, 0), Second = new GeoPoint(60, 20, 0) });
                int v = session.PutParameter(new DynamicParameterSettings { Kind = DynamicParameterKind.Visibility, Label = "V", First = new GeoPoint(0, 30, 0) });
                session.SetVisibilityState(v, "A", session.Geometry.ToArray());
                session.SetVisibilityState(v, "B", session.Geometry.ToArray());
                session.SetVisibilityGripParameters(v, "B", new[] { f });
                BlockRef placed = session.PrepareSave().Apply();
                placed.SetDynamicBlockValue(placed.DynamicBlockValues.Single(x => x.Label == "V").Key, "B");
                frame.SelectedObjects = new GeoObjectList(placed);
                Drag(new GeoPoint(50, 20, 0), new GeoPoint(50, 20, 0));
                Drag(new GeoPoint(100, 0, 0), new GeoPoint(130, 0, 0));
                return (placed.DynamicBlockValues.Single(x => x.Label == "D").Value, placed.DynamicBlockValues.Single(x => x.Label == "F").Value);
            });
            Assert.Equal("100", distance);
            Assert.Equal("反転あり", flip);
        }

        // a distance X and a lookup サイズ with the rows S (X 20) and L (X 60): L chosen on the page
        [Fact]
        public void ALookupRowChosenOnThePageShowsTheValueItSetsInTheTree()
        {
            string shown = ui.Invoke(() =>
            {
                var session = LineBlock();
                session.PutParameter(new DynamicParameterSettings { Kind = DynamicParameterKind.Distance, Label = "X", Second = new GeoPoint(100, 0, 0) });
                DynamicLookupSettings table = session.GetLookup(session.PutParameter(new DynamicParameterSettings { Kind = DynamicParameterKind.Lookup, Label = "サイズ", First = new GeoPoint(0, 20, 0) }));
                table.InputKeys = new[] { session.LookupInputs.Single().Key }; table.Names = new[] { "S", "L" }; table.Rows = new[] { new[] { 20.0 }, new[] { 60.0 } };
                session.PutLookup(table);
                frame.SelectedObjects = new GeoObjectList(session.PrepareSave().Apply());
                TreeNode group = Nodes("Action").First();
                ((IPropertyEntry)group.Nodes[1].Tag).EndEdit(false, true, "L");
                return group.Nodes[0].Text;
            });
            Assert.Equal("X: 60", shown);
        }

        // a section plane at z 10 through the box (z 0..20), made live with the toggle: seen from the top, the box's cut
        // face at z 10 (orange) where its top was, on the canvas and in the preview that view.capture paints; toggled
        // again, the box's top
        [Fact]
        public void ALiveSectionShowsTheCutFaceOfTheBoxUntilToggledAgain()
        {
            bool[] cut = ui.Invoke(() =>
            {
                ModelView view = Assert.IsType<ModelView>(canvas.GetView());
                Block section = RalveLin.Attribute.SectionPlaneManager.Create(new Plane(new GeoPoint(30, 30, 10), GeoVector.XAxis, GeoVector.YAxis), 40, 40);
                frame.Project.GetActiveModel().Add(section);
                frame.SelectedObjects = new GeoObjectList(section);
                view.ZoomTotal(1.1);
                bool Orange(Color c) => c.R > 200 && c.G > 100 && c.G < 160 && c.B < 60;
                bool Shown()
                {
                    using Bitmap shown = new Bitmap(canvas.Width, canvas.Height);
                    canvas.DrawToBitmap(shown, new Rectangle(0, 0, shown.Width, shown.Height));
                    PointF middle = view.Projection.ProjectF(new GeoPoint(30, 30, 10));
                    return Orange(shown.GetPixel((int)middle.X, (int)middle.Y));
                }
                bool Captured()
                {
                    using Bitmap captured = new Bitmap(200, 200);
                    using (PaintToOpenGL paint = new PaintToOpenGL(captured, 0.0)) { view.PaintModelPreview(paint, new Rectangle(0, 0, 200, 200), 1.1, 0, Color.White, 0, 0, false, 0, 0.25); paint.FinishPaint(); }
                    return (from x in Enumerable.Range(0, 200) from y in Enumerable.Range(0, 200) select captured.GetPixel(x, y)).Any(Orange);
                }
                Assert.True(frame.OnCommand("MenuId.SectionPlane.Live"));
                bool[] live = { Shown(), Captured() };
                Assert.True(frame.OnCommand("MenuId.SectionPlane.Live"));
                return live.Concat(new[] { Shown(), Captured() }).ToArray();
            });
            Assert.Equal(new[] { true, true, false, false }, cut);
        }

        // a red label on the box's top face (z 20) and a live section plane at z 10: the label is cut away with the top, on
        // the canvas and in the preview that view.capture paints
        [Fact]
        public void ALiveSectionCutsAwayTheLabelOnTheCutAwayTopOfTheBox()
        {
            int[] red = ui.Invoke(() =>
            {
                ModelView view = Assert.IsType<ModelView>(canvas.GetView());
                Face top = frame.Project.GetActiveModel().OfType<Solid>().Single().Shells[0].Faces.Single(f => f.GetExtent(0.0).Zmin > 19);
                SurfaceLabel.Apply(top, SurfaceLabel.Create(top, new GeoPoint(30, 30, 20), 18, 18, 0, "ABC", null, "Yu Gothic", Color.Red.ToArgb()), "add");
                Block section = RalveLin.Attribute.SectionPlaneManager.Create(new Plane(new GeoPoint(30, 30, 10), GeoVector.XAxis, GeoVector.YAxis), 40, 40);
                frame.Project.GetActiveModel().Add(section);
                frame.SelectedObjects = new GeoObjectList(section);
                view.ZoomTotal(1.1);
                bool Red(Color c) => c.R > 200 && c.G < 60 && c.B < 60;
                int Reds()
                {
                    using Bitmap shown = new Bitmap(canvas.Width, canvas.Height);
                    canvas.DrawToBitmap(shown, new Rectangle(0, 0, shown.Width, shown.Height));
                    using Bitmap captured = new Bitmap(200, 200);
                    using (PaintToOpenGL paint = new PaintToOpenGL(captured, 0.0)) { view.PaintModelPreview(paint, new Rectangle(0, 0, 200, 200), 1.1, 0, Color.White, 0, 0, false, 0, 0.25); paint.FinishPaint(); }
                    return new[] { shown, captured }.Sum(b => (from x in Enumerable.Range(0, b.Width) from y in Enumerable.Range(0, b.Height) select b.GetPixel(x, y)).Count(Red));
                }
                int whole = Reds();
                Assert.True(frame.OnCommand("MenuId.SectionPlane.Live"));
                return new[] { whole, Reds() };
            });
            Assert.True(red[0] > 0 && red[1] == 0, red[0] + ", " + red[1]);
        }

        // a circle added, then ラベル貼り付け clicked on the box's top face (z 20): one undo takes off just the label (the
        // circle stays), one redo puts it back
        [Fact]
        public void OneUndoAfterALabelPutOnAFaceTakesOffJustTheLabelAndRedoPutsItBack()
        {
            var shown = ui.Invoke(() =>
            {
                Model model = frame.Project.GetActiveModel();
                Ellipse circle = Ellipse.Construct();
                circle.SetCirclePlaneCenterRadius(Plane.XYPlane, new GeoPoint(80, 30, 0), 5);
                using (frame.Project.Undo.UndoFrame) model.Add(circle);
                frame.SnapMode = 0;
                Assert.True(frame.OnCommand("MenuId.Constr.SurfaceLabel"));
                Click(canvas.GetView(), new GeoPoint(30, 30, 20));
                // the labels on the box's faces and the circles in the model
                (int, int) Shown() => (model.OfType<Solid>().Single().Faces.Sum(f => f.SurfaceLabels?.Items.Length ?? 0), model.OfType<Ellipse>().Count());
                var labelled = Shown();
                Assert.True(frame.OnCommand("MenuId.Edit.Undo"));
                var undone = Shown();
                Assert.True(frame.OnCommand("MenuId.Edit.Redo"));
                return new[] { labelled, undone, Shown() };
            });
            Assert.Equal(new[] { (1, 1), (0, 1), (1, 1) }, shown);
        }
    }
}
