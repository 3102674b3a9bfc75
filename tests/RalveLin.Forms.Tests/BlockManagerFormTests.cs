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
                    using var form = new BlockManagerForm((paths, token) => Task.FromResult(new Image[0]));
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
    }
}
