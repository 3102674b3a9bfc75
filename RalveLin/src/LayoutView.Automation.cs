using System.Drawing;

namespace RalveLin
{
    public partial class LayoutView
    {
        /// <summary>Paints the paper of the layout (fitted and centred) into <paramref name="bitmap"/>.</summary>
        public void PaintLayoutPreview(Bitmap bitmap)
        {
            using (Bitmap page = CreatePreviewBitmap(bitmap.Width, bitmap.Height))
            using (Graphics g = Graphics.FromImage(bitmap))
            {
                g.DrawImage(page, new Rectangle(0, 0, bitmap.Width, bitmap.Height));
            }
        }
    }
}
