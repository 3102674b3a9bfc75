/*
 * Opens the block library window on the shared UI thread against a temporary library folder. The
 * folder is set through the AppDomain data key and cleared again afterwards. One test reads the
 * subfolders shown in the folder tree. The other hands the window a preview loader that returns a
 * 480 by 270 image holding a 100 by 100 black square, then measures the square in the listed image
 * to check that its proportions are kept.
 */
using System.Drawing;
using System.IO;
using System.Threading.Tasks;
using System.Windows.Forms;
using RalveLin.Forms;

namespace RalveLin.Forms.Tests
{
    /// <summary>The block library window.</summary>
    [Collection("UI thread")]
    public class BlockManagerFormTests
    {
        /// <summary>
        /// The collection fixture's UI thread; each form is made and read inside ui.Invoke.
        /// </summary>
        private readonly UiThread ui;

        public BlockManagerFormTests(UiThread ui) => this.ui = ui;

        [Fact]
        public void TheFolderTreeListsTheLibrarysSubfoldersAtFirstOpen()
        {
            string root = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            Directory.CreateDirectory(Path.Combine(root, "基本"));
            Directory.CreateDirectory(Path.Combine(root, "建具"));
            // the library folder of an installed program (Program sets it)
            AppDomain.CurrentDomain.SetData("CyneVia.BlockHome", root);
            try
            {
                string[] shown = ui.Invoke(() =>
                {
                    // The loader ignores its paths and token and returns no previews.
                    using var form = new BlockManagerForm((paths, token) => Task.FromResult(new Image[0]));
                    // Nodes[0] is the library root, and its children are the subfolders, compared
                    // in the order shown.
                    return form.Controls.OfType<TreeView>().Single().Nodes[0].Nodes.Cast<TreeNode>().Select(n => n.Text).ToArray();
                });
                Assert.Equal(new[] { "基本", "建具" }, shown);
            }
            finally
            {
                AppDomain.CurrentDomain.SetData("CyneVia.BlockHome", null);
                Directory.Delete(root, true);
            }
        }

        // a drawing's 16:9 preview of a square is listed as a square (before, the 96x72 list stretched it)
        [Fact]
        public void AListedPreviewKeepsTheShapeOfItsDrawing()
        {
            string root = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            Directory.CreateDirectory(root);
            // An empty drawing file gives the list one entry; its preview comes from the loader,
            // not from the file.
            File.WriteAllText(Path.Combine(root, "square.jdc"), "");
            AppDomain.CurrentDomain.SetData("CyneVia.BlockHome", root);
            try
            {
                var (width, height) = ui.Invoke(() =>
                {
                    var preview = new Bitmap(480, 270);
                    using (Graphics g = Graphics.FromImage(preview))
                    {
                        g.Clear(Color.White);
                        // The square spans x 190 to 290 and y 85 to 185, centred in the 480 by 270
                        // image.
                        g.FillRectangle(Brushes.Black, 190, 85, 100, 100);
                    }
                    using var form = new BlockManagerForm((paths, token) => Task.FromResult(new Image[] { preview }));
                    var shown = (Bitmap)form.Controls.OfType<ListView>().Single().LargeImageList.Images[0];
                    // A pixel counts as black when its alpha is above 128 and its brightness is
                    // below 0.5; the extremes of these pixels give the square's shown size.
                    var black = Enumerable.Range(0, shown.Width).SelectMany(x => Enumerable.Range(0, shown.Height).Where(y => shown.GetPixel(x, y).A > 128 && shown.GetPixel(x, y).GetBrightness() < 0.5f).Select(y => new Point(x, y))).ToArray();
                    return (black.Max(p => p.X) - black.Min(p => p.X) + 1, black.Max(p => p.Y) - black.Min(p => p.Y) + 1);
                });
                // Width and height may differ by one pixel, to allow for rounding when the image
                // is scaled.
                Assert.InRange(height - width, -1, 1);
            }
            finally
            {
                AppDomain.CurrentDomain.SetData("CyneVia.BlockHome", null);
                Directory.Delete(root, true);
            }
        }
    }
}
