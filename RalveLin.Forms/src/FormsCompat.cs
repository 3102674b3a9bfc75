using System;
using System.Drawing;
using System.Windows.Forms;

namespace RalveLin.Forms
{
	/// <summary>
	/// Windows Forms members of newer .NET that Mono's Windows Forms lacks: TextBox.PlaceholderText (kept
	/// for the caller; Mono draws no cue banner) and the screen resolution that Control.DeviceDpi gives.
	/// </summary>
	internal static class FormsCompat
	{
		extension(TextBox textBox)
		{
			public string PlaceholderText
			{
				get { return textBox.AccessibleDescription; }
				set { textBox.AccessibleDescription = value; }
			}
		}

		extension(Control control)
		{
			/// <summary>Dots per inch of the screen the control is on (96 at 100 %).</summary>
			public int ScreenDpi
			{
				get
				{
					using (Graphics g = control.IsHandleCreated ? control.CreateGraphics() : Graphics.FromHwnd(IntPtr.Zero))
						return (int)Math.Round(g.DpiX);
				}
			}
		}
	}
}
