// Stand-in for Krypton.Toolkit (not served here): the form, panel and context-menu types that
// CyneVia's main window uses, on plain Windows Forms. Written from the program's calls only.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace Krypton.Toolkit
{
    /// <summary>Colour scheme of a form or ribbon; the program only casts numbers to it.</summary>
    public enum PaletteMode
    {
        Global = 0
    }

    /// <summary>A form; CloseBox false leaves closing to the ribbon's own close box.</summary>
    public class KryptonForm : Form
    {
        [DefaultValue(true)]
        public bool CloseBox { get; set; } = true;

        public PaletteMode PaletteMode { get; set; }
    }

    public class KryptonPanel : Panel, ISupportInitialize
    {
        public void BeginInit() { }
        public void EndInit() { }
    }

    public abstract class KryptonContextMenuItemBase
    {
        internal abstract IEnumerable<ToolStripItem> CreateItems();
    }

    /// <summary>A clickable entry of a context menu.</summary>
    public class KryptonContextMenuItem : KryptonContextMenuItemBase
    {
        private readonly EventHandler click;

        public KryptonContextMenuItem(string text, Image image, EventHandler click)
        {
            Text = text;
            Image = image;
            this.click = click;
        }

        public string Text { get; set; }
        public Image Image { get; set; }
        public bool Enabled { get; set; } = true;

        internal override IEnumerable<ToolStripItem> CreateItems()
        {
            var item = new ToolStripMenuItem(Text, Image) { Enabled = Enabled };
            if (click != null) item.Click += (s, e) => click(this, e);
            yield return item;
        }
    }

    /// <summary>A block of entries inside a context menu.</summary>
    public class KryptonContextMenuItems : KryptonContextMenuItemBase
    {
        public List<KryptonContextMenuItemBase> Items { get; } = new List<KryptonContextMenuItemBase>();

        internal override IEnumerable<ToolStripItem> CreateItems()
        {
            foreach (KryptonContextMenuItemBase item in Items)
                foreach (ToolStripItem created in item.CreateItems()) yield return created;
        }
    }

    /// <summary>A context menu; shown as a ContextMenuStrip built from its items.</summary>
    public class KryptonContextMenu : Component
    {
        internal ContextMenuStrip Strip;

        public List<KryptonContextMenuItemBase> Items { get; } = new List<KryptonContextMenuItemBase>();

        internal void Show(Control owner, Point screenLocation)
        {
            Strip?.Dispose();
            Strip = new ContextMenuStrip();
            foreach (KryptonContextMenuItemBase item in Items)
            {
                if (Strip.Items.Count > 0 && item is KryptonContextMenuItems) Strip.Items.Add(new ToolStripSeparator());
                foreach (ToolStripItem created in item.CreateItems()) Strip.Items.Add(created);
            }
            Strip.Show(owner, owner.PointToClient(screenLocation));
        }
    }
}
