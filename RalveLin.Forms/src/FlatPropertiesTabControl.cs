/*
 * A tab control whose window drops the sunken client-edge border and whose tabs are flat buttons,
 * fixed in size, owner-drawn, and repainted on every resize.
 */
using System.Windows.Forms;

namespace RalveLin.Forms
{
	internal class FlatPropertiesTabControl : TabControl
	{
		private const int WS_EX_CLIENTEDGE = 0x200;

		protected override CreateParams CreateParams
		{
			get
			{
				CreateParams parameters = base.CreateParams;
				// Clearing this extended-style bit removes the sunken three-dimensional frame that
				// the window would otherwise draw around the tab pages.
				parameters.ExStyle &= ~WS_EX_CLIENTEDGE;
				return parameters;
			}
		}

		public FlatPropertiesTabControl()
		{
			Appearance = TabAppearance.FlatButtons;
			DrawMode = TabDrawMode.OwnerDrawFixed;
			SizeMode = TabSizeMode.Fixed;
			SetStyle(ControlStyles.ResizeRedraw, true);
		}
	}
}
