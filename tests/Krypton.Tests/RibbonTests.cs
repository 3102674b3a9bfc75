/*
 * Builds a Krypton ribbon with two tabs and a group holding a split button inside a triple, shows
 * it on a form, and checks tab change events, the button's click, its drop-down menu, and that a
 * disabled button takes no click. Mouse input goes straight to the protected OnMouseUp of the
 * control found by its type name, and the menu's strip is read from a private field; both are
 * reached through reflection. Application.DoEvents lets the form process pending work between
 * steps, so the button's control exists before it is searched for.
 */
using System;
using System.Drawing;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Krypton.Ribbon;
using Krypton.Toolkit;
using Xunit;

namespace Krypton.Tests
{
    public class RibbonTests
    {
        // A ribbon built as fmMain builds it: two tabs, a group with a triple and a split button.
        [Fact]
        public void RibbonRaisesTabChangeClickAndMenu()
        {
            using (var form = new KryptonForm { Width = 600, Height = 300 })
            {
                var ribbon = new KryptonRibbon();
                var tab1 = new KryptonRibbonTab { Text = "File" };
                var tab2 = new KryptonRibbonTab { Text = "Draw" };
                var group = new KryptonRibbonGroup { TextLine1 = "Lines" };
                tab2.Groups.Add(group);
                ((System.ComponentModel.ISupportInitialize)ribbon).BeginInit();
                ribbon.RibbonTabs.AddRange(new[] { tab1, tab2 });
                ribbon.SelectedTab = tab2;
                ((System.ComponentModel.ISupportInitialize)ribbon).EndInit();
                form.Controls.Add(ribbon);
                form.Show();

                int clicks = 0, menuClicks = 0, tabChanges = 0;
                // The button is made after the form is shown; DoEvents after it joins the group
                // lets the ribbon build its control.
                var button = new KryptonRibbonGroupButton { TextLine1 = "Line", ButtonType = GroupButtonType.Split };
                button.Click += (s, e) => clicks++;
                var items = new KryptonContextMenuItems();
                items.Items.Add(new KryptonContextMenuItem("Single", null, (s, e) => menuClicks++));
                button.KryptonContextMenu = new KryptonContextMenu();
                button.KryptonContextMenu.Items.Add(items);
                var triple = new KryptonRibbonGroupTriple { MaximumSize = GroupItemSize.Large, MinimumSize = GroupItemSize.Large };
                triple.Items.Add(button);
                group.Items.Add(triple);
                Application.DoEvents();

                // The handler is attached after the setup has selected a tab, so only the two
                // changes below are counted: to the first tab and back.
                ribbon.SelectedTabChanged += (s, e) => tabChanges++;
                ribbon.SelectedTab = ribbon.RibbonTabs[0];
                ribbon.SelectedTab = ribbon.RibbonTabs[1];
                Application.DoEvents();
                Assert.Equal(2, tabChanges);

                Control control = FindButtonControl(ribbon);
                // A point near the top of the split button hits its button part and raises Click.
                MouseUp(control, new Point(control.Width / 2, 10));
                Assert.Equal(1, clicks);

                // A point 4 pixels above the bottom hits the drop-down part: Click stays at 1 and
                // the menu opens instead.
                MouseUp(control, new Point(control.Width / 2, control.Height - 4));
                Assert.Equal(1, clicks);
                ContextMenuStrip strip = GetStrip(button.KryptonContextMenu);
                Assert.True(strip.Visible);
                strip.Items[0].PerformClick();
                Assert.Equal(1, menuClicks);
                // The strip is closed so that the rest of the test does not run with the menu
                // open.
                strip.Close();

                button.Enabled = false;
                Application.DoEvents();
                // The control is looked up again after DoEvents rather than reusing the one found
                // earlier.
                control = FindButtonControl(ribbon);
                MouseUp(control, new Point(control.Width / 2, 10));
                Assert.Equal(1, clicks);
                form.Close();
            }
        }

        /// <summary>
        /// Depth-first search that returns the first control whose type name matches, or null if
        /// there is none.
        /// </summary>
        private static Control FindButtonControl(Control parent)
        {
            foreach (Control c in parent.Controls)
            {
                if (c.GetType().Name == "RibbonButtonControl") return c;
                Control found = FindButtonControl(c);
                if (found != null) return found;
            }
            return null;
        }

        private static void MouseUp(Control control, Point p)
        {
            // OnMouseUp is protected on Control, so it is called through reflection; only the
            // release is sent, and no press comes before it.
            MethodInfo onMouseUp = typeof(Control).GetMethod("OnMouseUp", BindingFlags.Instance | BindingFlags.NonPublic);
            onMouseUp.Invoke(control, new object[] { new MouseEventArgs(MouseButtons.Left, 1, p.X, p.Y, 0) });
        }

        private static ContextMenuStrip GetStrip(KryptonContextMenu menu) =>
            (ContextMenuStrip)typeof(KryptonContextMenu).GetField("Strip", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(menu);
    }
}
