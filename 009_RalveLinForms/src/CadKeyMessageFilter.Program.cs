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
		/// A key other than Delete and Escape goes to <see cref="ShortcutHandler"/> while the main window is active,
		/// unless it is typed into a text field.
		/// </summary>
		private bool PreFilterShortcut(ref Message m, Keys key)
		{
			if (ShortcutHandler == null) return false;
			Form form = getForm?.Invoke();
			if (form == null || form.IsDisposed || !(isActive?.Invoke() ?? false)) return false;
			Control focused = Control.FromHandle(m.HWnd);
			if (focused is TextBoxBase || focused is ComboBox || focused is NumericUpDown || focused is DataGridView || focused?.Parent is DataGridView) return false;
			bool repeated = ((long)m.LParam & 0x40000000L) != 0;
			return ShortcutHandler(key | Control.ModifierKeys, repeated);
		}
	}
}
