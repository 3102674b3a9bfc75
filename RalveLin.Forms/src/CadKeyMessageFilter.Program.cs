using System;
using System.Windows.Forms;

namespace RalveLin.Forms
{
	public sealed partial class CadKeyMessageFilter
	{
		/// <summary>
		/// The keyboard shortcuts of the main window: called with the key and its modifiers and whether the key is held
		/// (auto-repeat); returns true when it ran a command, and the key goes no further.
		/// </summary>
		public Func<Keys, bool, bool> ShortcutHandler { get; set; }

		/// <summary>
		/// A key goes to <see cref="ShortcutHandler"/> while the main window is active, unless it is typed into a
		/// text field (a drop-down list, with no text of its own, is none unless it is dropped down); Delete and Escape only when the frame has
		/// not taken them.
		/// </summary>
		private bool PreFilterShortcut(ref Message m, Keys key)
		{
			if (ShortcutHandler == null) return false;
			Form form = getForm?.Invoke();
			if (form == null || form.IsDisposed || !(isActive?.Invoke() ?? false)) return false;
			Control focused = Control.FromHandle(m.HWnd);
			if (IsTextField(focused)) return false;
			return ShortcutHandler(key | Control.ModifierKeys, repeated);
		}

		/// <summary>A control that keeps the keys typed into it: a text field (a drop-down list, with no text of its own,
		/// is none unless it is dropped down, nor is a page's value box with no entry selected), a number box or a grid and its cell editor.</summary>
		private static bool IsTextField(Control focused)
		{
			return focused is TextBoxBase && !(focused.Parent is PropertyPage page && page.GetCurrentSelection() == null) || focused is ComboBox { DropDownStyle: not ComboBoxStyle.DropDownList } or ComboBox { DroppedDown: true } || focused is NumericUpDown || focused is DataGridView || focused?.Parent is DataGridView;
		}
	}
}
