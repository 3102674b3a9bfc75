using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using RalveLin.UserInterface;

namespace RalveLin.Forms
{
	/// <summary>
	/// The properties and input panel: one tab per property page ("Project", "Global", "View",
	/// "Action", ...), each showing its IShowProperty entries. Pages can be hidden and shown again.
	/// </summary>
	public class PropertiesExplorer : UserControl, IControlCenter
	{
		private readonly FlatPropertiesTabControl tabs = new FlatPropertiesTabControl();
		private readonly List<PropertyPage> pages = new List<PropertyPage>();
		private readonly HashSet<string> hidden = new HashSet<string>();

		public PropertiesExplorer()
		{
			tabs.Dock = DockStyle.Fill;
			tabs.ItemSize = new Size(72, 22);
			tabs.DrawItem += DrawTab;
			tabs.SelectedIndexChanged += (s, e) => { if (ActivePropertyPage != null) PropertyPageSelected?.Invoke(ActivePropertyPage); };
			Controls.Add(tabs);
		}

		/// <summary>The frame whose pages this explorer shows.</summary>
		public IFrame Frame { get; set; }

		/// <summary>Raised when a page comes to the front (its owner may fill it anew).</summary>
		public event System.Action<IPropertyPage> PropertyPageSelected;

		/// <summary>Shows the current values of the entries again, then repaints.</summary>
		public override void Refresh()
		{
			foreach (PropertyPage page in pages) page.RefreshAll();
			base.Refresh();
		}

		public IPropertyPage ActivePropertyPage => tabs.SelectedTab as PropertyPage;

		public IPropertyPage AddPropertyPage(string titleId, int iconId)
		{
			PropertyPage page = pages.FirstOrDefault(p => p.TitleId == titleId);
			if (page != null) return page;
			page = new PropertyPage(titleId, this);
			pages.Add(page);
			if (!hidden.Contains(titleId)) tabs.TabPages.Add(page);
			return page;
		}

		public IPropertyPage GetPropertyPage(string titleId) => pages.FirstOrDefault(p => p.TitleId == titleId);

		/// <summary>Brings the page to the front (and back into the tabs if it was hidden); false if there is no such page yet.</summary>
		public bool ShowPropertyPage(string titleId)
		{
			hidden.Remove(titleId);
			PropertyPage page = pages.FirstOrDefault(p => p.TitleId == titleId);
			if (page == null) return false;
			if (!tabs.TabPages.Contains(page)) tabs.TabPages.Insert(System.Math.Min(pages.IndexOf(page), tabs.TabPages.Count), page);
			tabs.SelectedTab = page;
			return true;
		}

		public void HidePropertyPage(string titleId)
		{
			hidden.Add(titleId);
			PropertyPage page = pages.FirstOrDefault(p => p.TitleId == titleId);
			if (page != null && tabs.TabPages.Contains(page)) tabs.TabPages.Remove(page);
		}

		public void RemovePropertyPage(string titleId)
		{
			PropertyPage page = pages.FirstOrDefault(p => p.TitleId == titleId);
			if (page == null) return;
			page.Clear();
			tabs.TabPages.Remove(page);
			pages.Remove(page);
			page.Dispose();
		}

		private void DrawTab(object sender, DrawItemEventArgs e)
		{
			TabPage page = tabs.TabPages[e.Index];
			bool selected = e.Index == tabs.SelectedIndex;
			using (SolidBrush back = new SolidBrush(selected ? SystemColors.Window : SystemColors.Control)) e.Graphics.FillRectangle(back, e.Bounds);
			TextRenderer.DrawText(e.Graphics, page.Text, Font, e.Bounds, SystemColors.ControlText, TextFormatFlags.HorizontalCenter | TextFormatFlags.VerticalCenter | TextFormatFlags.EndEllipsis);
		}
	}
}
