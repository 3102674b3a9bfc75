// Stand-in for Krypton.Ribbon (not served here): a ribbon with tabs, groups, triples of buttons
// (push, split, drop-down) and tooltips, on plain Windows Forms. Written from the program's calls only.
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Krypton.Toolkit;

namespace Krypton.Ribbon
{
    public enum GroupButtonType
    {
        Push,
        Split,
        DropDown
    }

    public enum GroupItemSize
    {
        Small,
        Medium,
        Large
    }

    /// <summary>A part of the ribbon; a change to it lays the ribbon out again.</summary>
    public abstract class RibbonElement : Component
    {
        internal RibbonElement Owner;

        internal virtual void NotifyChanged() => Owner?.NotifyChanged();
    }

    /// <summary>A list of ribbon parts that knows its owner.</summary>
    public class RibbonCollection<T> : Collection<T> where T : RibbonElement
    {
        private readonly RibbonElement owner;

        internal RibbonCollection(RibbonElement owner) { this.owner = owner; }

        public void AddRange(T[] items)
        {
            foreach (T item in items) Add(item);
        }

        protected override void InsertItem(int index, T item)
        {
            item.Owner = owner;
            base.InsertItem(index, item);
            owner.NotifyChanged();
        }

        protected override void RemoveItem(int index)
        {
            this[index].Owner = null;
            base.RemoveItem(index);
            owner.NotifyChanged();
        }
    }

    public class RibbonFileAppButton
    {
        /// <summary>
        /// AppButtonVisible is only stored: this stub draws no application button whatever its
        /// value, while Krypton shows the file/app button on the ribbon when it is true.
        /// </summary>
        public bool AppButtonVisible { get; set; } = true;
        public bool FormCloseBoxVisible { get; set; }
    }

    public class RibbonFileAppTab
    {
        public string FileAppTabText { get; set; }
    }

    public class RibbonToolTipValues
    {
        public string Heading { get; set; }
        public string Description { get; set; }
        public bool EnableToolTips { get; set; }
    }

    public class KryptonRibbonTab : RibbonElement
    {
        public KryptonRibbonTab() { Groups = new RibbonCollection<KryptonRibbonGroup>(this); }

        public string Text { get; set; }
        public object Tag { get; set; }
        public RibbonCollection<KryptonRibbonGroup> Groups { get; }
    }

    public class KryptonRibbonGroup : RibbonElement
    {
        public KryptonRibbonGroup() { Items = new RibbonCollection<KryptonRibbonGroupTriple>(this); }

        public string TextLine1 { get; set; }
        public Image Image { get; set; }
        /// <summary>
        /// DialogBoxLauncher is only stored: this stub draws no launcher button on the group
        /// caption, whereas Krypton shows one beside the group title when it is true.
        /// </summary>
        public bool DialogBoxLauncher { get; set; } = true;
        public int MinimumWidth { get; set; }
        public RibbonCollection<KryptonRibbonGroupTriple> Items { get; }
    }

    /// <summary>Up to three buttons: side by side when large, stacked when medium or small.</summary>
    public class KryptonRibbonGroupTriple : RibbonElement
    {
        public KryptonRibbonGroupTriple() { Items = new RibbonCollection<KryptonRibbonGroupButton>(this); }

        public GroupItemSize MaximumSize { get; set; } = GroupItemSize.Large;
        /// <summary>
        /// MinimumSize is kept but never read: this stub lays each triple out at its MaximumSize
        /// only, while Krypton shrinks triples step by step down towards MinimumSize when the
        /// ribbon is too narrow for its groups.
        /// </summary>
        public GroupItemSize MinimumSize { get; set; } = GroupItemSize.Small;
        public RibbonCollection<KryptonRibbonGroupButton> Items { get; }
    }

    public class KryptonRibbonGroupButton : RibbonElement
    {
        private bool enabled = true;

        public string TextLine1 { get; set; }
        public string TextLine2 { get; set; }
        public GroupButtonType ButtonType { get; set; }
        public Image ImageLarge { get; set; }
        public Image ImageSmall { get; set; }
        public object Tag { get; set; }
        public KryptonContextMenu KryptonContextMenu { get; set; }
        public RibbonToolTipValues ToolTipValues { get; } = new RibbonToolTipValues();

        public bool Enabled
        {
            get => enabled;
            set { if (enabled == value) return; enabled = value; NotifyChanged(); }
        }

        public event EventHandler Click;

        internal void PerformClick()
        {
            if (Enabled) Click?.Invoke(this, EventArgs.Empty);
        }
    }

    /// <summary>The ribbon control: a row of tab headers over the groups of the selected tab.</summary>
    public class KryptonRibbon : Control, ISupportInitialize
    {
        private const int HeaderHeight = 24;
        private const int GroupHeight = 96;
        private readonly RootElement root;
        private readonly FlowLayoutPanel headers = new FlowLayoutPanel { Dock = DockStyle.Top, Height = HeaderHeight, WrapContents = false };
        private readonly FlowLayoutPanel groupArea = new FlowLayoutPanel { Dock = DockStyle.Fill, WrapContents = false, AutoScroll = true };
        private readonly ToolTip toolTip = new ToolTip();
        private KryptonRibbonTab selectedTab;
        private bool initializing, layoutPending;

        public KryptonRibbon()
        {
            root = new RootElement(this);
            RibbonTabs = new RibbonCollection<KryptonRibbonTab>(root);
            Dock = DockStyle.Top;
            Height = HeaderHeight + GroupHeight + 4;
            Controls.Add(groupArea);
            Controls.Add(headers);
        }

        public RibbonCollection<KryptonRibbonTab> RibbonTabs { get; }
        public RibbonFileAppButton RibbonFileAppButton { get; } = new RibbonFileAppButton();
        public RibbonFileAppTab RibbonFileAppTab { get; } = new RibbonFileAppTab();
        /// <summary>
        /// HideRibbonSize and AllowMinimizedChange are stored and never read here; in Krypton the
        /// ribbon hides itself when the form is smaller than HideRibbonSize, and the user may
        /// minimize the ribbon when AllowMinimizedChange is true.
        /// </summary>
        public Size HideRibbonSize { get; set; }
        public bool AllowMinimizedChange { get; set; } = true;
        /// <summary>
        /// PaletteMode is stored but not applied: this stub paints tabs, groups and buttons in
        /// system colours, unlike Krypton, which styles the ribbon from the chosen palette.
        /// </summary>
        public PaletteMode PaletteMode { get; set; }

        public event EventHandler SelectedTabChanged;

        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public KryptonRibbonTab SelectedTab
        {
            get => selectedTab;
            set
            {
                if (selectedTab == value) return;
                selectedTab = value;
                LayoutRibbon();
                SelectedTabChanged?.Invoke(this, EventArgs.Empty);
            }
        }

        public void BeginInit() { initializing = true; }

        public void EndInit()
        {
            initializing = false;
            LayoutRibbon();
        }

        protected override void OnHandleCreated(EventArgs e)
        {
            base.OnHandleCreated(e);
            LayoutRibbon();
        }

        private void ScheduleLayout()
        {
            if (initializing || layoutPending) return;
            if (!IsHandleCreated) return; // OnHandleCreated lays the ribbon out
            layoutPending = true;
            BeginInvoke((Action)(() => { layoutPending = false; LayoutRibbon(); }));
        }

        /// <summary>Builds the tab headers and the selected tab's groups anew.</summary>
        private void LayoutRibbon()
        {
            if (initializing) return;
            SuspendLayout();
            foreach (Control c in headers.Controls.Cast<Control>().Concat(groupArea.Controls.Cast<Control>()).ToList()) c.Dispose();
            foreach (KryptonRibbonTab tab in RibbonTabs)
            {
                var header = new Button
                {
                    Text = tab.Text,
                    AutoSize = true,
                    FlatStyle = FlatStyle.Flat,
                    Height = HeaderHeight - 2,
                    Margin = new Padding(1, 1, 1, 0),
                    BackColor = tab == selectedTab ? SystemColors.Window : SystemColors.Control
                };
                KryptonRibbonTab target = tab;
                header.Click += (s, e) => SelectedTab = target;
                headers.Controls.Add(header);
            }
            if (RibbonFileAppButton.FormCloseBoxVisible)
            {
                var close = new Button { Text = "×", Width = 28, Height = HeaderHeight - 2, FlatStyle = FlatStyle.Flat };
                close.Click += (s, e) => FindForm()?.Close();
                headers.Controls.Add(close);
            }
            if (selectedTab != null)
            {
                foreach (KryptonRibbonGroup group in selectedTab.Groups) groupArea.Controls.Add(CreateGroup(group));
            }
            ResumeLayout(true);
        }

        private Control CreateGroup(KryptonRibbonGroup group)
        {
            var panel = new Panel { Height = GroupHeight, Margin = new Padding(2), BorderStyle = BorderStyle.FixedSingle };
            var caption = new Label { Text = group.TextLine1, Dock = DockStyle.Bottom, Height = 16, TextAlign = ContentAlignment.MiddleCenter };
            var buttons = new FlowLayoutPanel { Dock = DockStyle.Fill, WrapContents = false, Margin = Padding.Empty };
            foreach (KryptonRibbonGroupTriple triple in group.Items)
            {
                bool large = triple.MaximumSize == GroupItemSize.Large;
                var column = new FlowLayoutPanel { FlowDirection = large ? FlowDirection.LeftToRight : FlowDirection.TopDown, WrapContents = false, AutoSize = true, Margin = Padding.Empty };
                foreach (KryptonRibbonGroupButton button in triple.Items) column.Controls.Add(CreateButton(button, triple.MaximumSize));
                buttons.Controls.Add(column);
            }
            panel.Controls.Add(buttons);
            panel.Controls.Add(caption);
            int width = buttons.Controls.Cast<Control>().Sum(c => c.PreferredSize.Width + 2) + 6;
            panel.Width = Math.Max(Math.Max(width, group.MinimumWidth), TextRenderer.MeasureText(group.TextLine1 ?? "", Font).Width + 12);
            return panel;
        }

        private Control CreateButton(KryptonRibbonGroupButton button, GroupItemSize size)
        {
            var control = new RibbonButtonControl(button, size);
            if (button.ToolTipValues.EnableToolTips)
            {
                toolTip.SetToolTip(control, button.ToolTipValues.Description ?? "");
                // Unlike Krypton's own styled tooltips, this stub uses one shared Windows Forms
                // ToolTip, so the heading only becomes its title when the mouse enters the button.
                control.MouseEnter += (s, e) => toolTip.ToolTipTitle = button.ToolTipValues.Heading ?? "";
            }
            return control;
        }

        private sealed class RootElement : RibbonElement
        {
            private readonly KryptonRibbon ribbon;

            public RootElement(KryptonRibbon ribbon) { this.ribbon = ribbon; }

            internal override void NotifyChanged()
            {
                if (ribbon.selectedTab == null && ribbon.RibbonTabs.Count > 0) ribbon.selectedTab = ribbon.RibbonTabs[0];
                if (ribbon.selectedTab != null && !ribbon.RibbonTabs.Contains(ribbon.selectedTab)) ribbon.selectedTab = ribbon.RibbonTabs.FirstOrDefault();
                ribbon.ScheduleLayout();
            }
        }
    }

    /// <summary>One ribbon button: image and text; a split button's arrow part and a drop-down button open the menu.</summary>
    internal sealed class RibbonButtonControl : Control
    {
        private const int ArrowZone = 12;
        private readonly KryptonRibbonGroupButton button;
        private readonly GroupItemSize size;
        private bool hot;

        public RibbonButtonControl(KryptonRibbonGroupButton button, GroupItemSize size)
        {
            this.button = button;
            this.size = size;
            Enabled = button.Enabled;
            Margin = new Padding(1);
            SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer | ControlStyles.UserPaint, true);
            Size = PreferredSize;
        }

        private string Caption => string.Join(" ", new[] { button.TextLine1, button.TextLine2 }.Where(t => !string.IsNullOrEmpty(t)));

        public override Size GetPreferredSize(Size proposedSize)
        {
            int text = TextRenderer.MeasureText(Caption, Font).Width;
            int arrow = button.ButtonType == GroupButtonType.Push ? 0 : ArrowZone;
            if (size == GroupItemSize.Large) return new Size(Math.Max(40, Math.Min(text, 90) + 8), 76);
            if (size == GroupItemSize.Medium) return new Size(16 + text + 10 + arrow, 24);
            return new Size(22 + arrow, 24);
        }

        /// <summary>True where a click opens the menu instead of raising Click.</summary>
        private bool IsMenuPart(Point p)
        {
            if (button.ButtonType == GroupButtonType.DropDown) return true;
            if (button.ButtonType != GroupButtonType.Split) return false;
            return size == GroupItemSize.Large ? p.Y >= Height - ArrowZone - 4 : p.X >= Width - ArrowZone;
        }

        protected override void OnMouseEnter(EventArgs e) { hot = true; Invalidate(); base.OnMouseEnter(e); }
        protected override void OnMouseLeave(EventArgs e) { hot = false; Invalidate(); base.OnMouseLeave(e); }

        protected override void OnMouseUp(MouseEventArgs e)
        {
            base.OnMouseUp(e);
            if (!button.Enabled || e.Button != MouseButtons.Left || !ClientRectangle.Contains(e.Location)) return;
            if (IsMenuPart(e.Location))
            {
                if (button.KryptonContextMenu != null) button.KryptonContextMenu.Show(this, PointToScreen(new Point(0, Height)));
            }
            else
            {
                button.PerformClick();
            }
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            Graphics g = e.Graphics;
            g.Clear(hot && button.Enabled ? SystemColors.ControlLight : SystemColors.Control);
            Color textColor = button.Enabled ? SystemColors.ControlText : SystemColors.GrayText;
            Image image = size == GroupItemSize.Large ? (button.ImageLarge ?? button.ImageSmall) : (button.ImageSmall ?? button.ImageLarge);
            if (size == GroupItemSize.Large)
            {
                if (image != null) DrawImage(g, image, new Rectangle((Width - 32) / 2, 4, 32, 32));
                TextRenderer.DrawText(g, Caption, Font, new Rectangle(0, 38, Width, Height - 38 - (button.ButtonType == GroupButtonType.Push ? 0 : ArrowZone)), textColor,
                    TextFormatFlags.HorizontalCenter | TextFormatFlags.WordBreak);
                if (button.ButtonType != GroupButtonType.Push) DrawArrow(g, new Point(Width / 2, Height - ArrowZone / 2 - 2), textColor);
            }
            else
            {
                if (image != null) DrawImage(g, image, new Rectangle(3, 4, 16, 16));
                if (size == GroupItemSize.Medium) TextRenderer.DrawText(g, Caption, Font, new Point(22, 5), textColor);
                if (button.ButtonType != GroupButtonType.Push) DrawArrow(g, new Point(Width - ArrowZone / 2 - 1, Height / 2), textColor);
            }
            if (hot && button.Enabled) g.DrawRectangle(SystemPens.Highlight, 0, 0, Width - 1, Height - 1);
        }

        private void DrawImage(Graphics g, Image image, Rectangle target)
        {
            if (button.Enabled) g.DrawImage(image, target);
            else ControlPaint.DrawImageDisabled(g, image, target.X, target.Y, SystemColors.Control);
        }

        private static void DrawArrow(Graphics g, Point center, Color color)
        {
            using (var brush = new SolidBrush(color))
                g.FillPolygon(brush, new[] { new Point(center.X - 3, center.Y - 1), new Point(center.X + 4, center.Y - 1), new Point(center.X, center.Y + 3) });
        }
    }
}
