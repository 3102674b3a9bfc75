using System;
using System.Windows.Forms;

namespace RalveLin.Forms
{
	/// <summary>
	/// Sends Delete and Escape to the frame (its active action) while the main window is active, also
	/// when the focus is not on the canvas (a ribbon button, the properties explorer's tree); a key the
	/// frame leaves (Delete with nothing in the action to delete) goes on to the shortcuts. Keys typed
	/// into a text field (or while a property value is edited) stay there.
	/// </summary>
	public sealed partial class CadKeyMessageFilter : IMessageFilter, IDisposable
	{
		private const int WM_KEYDOWN = 0x100;
		private const int WM_KEYUP = 0x101;

		private readonly Func<Form> getForm;
		private readonly Func<bool> isActive;
		private readonly IFrame frame;
		private readonly PropertiesExplorer propertiesExplorer;
		private bool installed;
		private Keys heldKey; // pressed and not yet released: a WM_KEYDOWN of it again is auto-repeat
		private bool repeated;

		public CadKeyMessageFilter(Func<Form> getForm, Func<bool> isActive, IFrame frame, PropertiesExplorer propertiesExplorer)
		{
			this.getForm = getForm;
			this.isActive = isActive;
			this.frame = frame;
			this.propertiesExplorer = propertiesExplorer;
		}

		public void Install()
		{
			if (installed) return;
			Application.AddMessageFilter(this);
			installed = true;
		}

		public bool PreFilterMessage(ref Message m)
		{
			if (m.Msg == WM_KEYUP && ((Keys)(int)(long)m.WParam & Keys.KeyCode) == heldKey) heldKey = Keys.None;
			if (m.Msg != WM_KEYDOWN) return false;
			Keys key = (Keys)(int)(long)m.WParam & Keys.KeyCode;
			// Windows marks a repeat in bit 30 of LParam; Mono sets that bit on every key press, so a repeat is
			// also a key that was not released since it was last pressed
			repeated = ((long)m.LParam & 0x40000000L) != 0 && key == heldKey;
			heldKey = key;
			if (key != Keys.Delete && key != Keys.Escape) return PreFilterShortcut(ref m, key);
			Form form = getForm?.Invoke();
			if (form == null || form.IsDisposed || !(isActive?.Invoke() ?? false)) return false;
			Control focused = Control.FromHandle(m.HWnd);
			if (IsTextField(focused)) return false;
			if (focused is CadCanvas) return PreFilterShortcut(ref m, key); // the canvas hands its other keys to the frame itself
			Substitutes.KeyEventArgs e = new Substitutes.KeyEventArgs((Substitutes.Keys)(int)(key | Control.ModifierKeys));
			return frame != null && frame.PreProcessKeyDown(e) || PreFilterShortcut(ref m, key);
		}

		public void Dispose()
		{
			if (!installed) return;
			Application.RemoveMessageFilter(this);
			installed = false;
		}
	}
}
