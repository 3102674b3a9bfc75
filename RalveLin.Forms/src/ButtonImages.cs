using System.Drawing;
using System.Windows.Forms;

namespace RalveLin.Forms
{
	/// <summary>
	/// The images of the command buttons, indexed as MenuResource.FindImageIndex gives them. The image
	/// strip is not in the repository, so the list holds no images yet (callers fall back to text).
	/// </summary>
	public static class ButtonImages
	{
		private static ImageList buttonImageList;

		public static ImageList ButtonImageList => buttonImageList ??= new ImageList { ImageSize = new Size(16, 16), ColorDepth = ColorDepth.Depth32Bit };
	}
}
