using System;
using System.Drawing;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// A raster image placed in the model: the bitmap fills the parallelogram at <see cref="Location"/> spanned by
    /// <see cref="DirectionWidth"/> (along the rows of pixels) and <see cref="DirectionHeight"/> (up the columns).
    /// <see cref="Path"/> keeps the file the image was read from.
    /// </summary>
    [Serializable]
    public class Picture : IGeoObjectImpl
    {
        private Bitmap bitmap;
        private GeoPoint location;
        private GeoVector directionWidth = GeoVector.XAxis, directionHeight = GeoVector.YAxis;
        private string path;

        protected Picture()
        {
        }

        public static Picture Construct() => new Picture();

        public Bitmap Bitmap => bitmap;
        public GeoPoint Location => location;
        public GeoVector DirectionWidth => directionWidth;
        public GeoVector DirectionHeight => directionHeight;

        /// <summary>The file the image was read from.</summary>
        public string Path
        {
            get => path;
            set { using (new Changing(this, "Path")) { path = value; } }
        }

        /// <summary>Places <paramref name="image"/> at <paramref name="origin"/> (its lower left corner) with the two edge vectors.</summary>
        public void Set(Bitmap image, GeoPoint origin, GeoVector width, GeoVector height)
        {
            using (new Changing(this, "Set"))
            {
                bitmap = image;
                location = origin;
                directionWidth = width;
                directionHeight = height;
            }
        }

        private GeoPoint[] Corners() => new[] { location, location + directionWidth, location + directionWidth + directionHeight, location + directionHeight };

        public override IGeoObject Clone()
        {
            Picture res = Construct();
            res.bitmap = bitmap;
            res.location = location;
            res.directionWidth = directionWidth;
            res.directionHeight = directionHeight;
            res.path = path;
            res.CopyAttributes(this);
            return res;
        }

        public override void CopyGeometry(IGeoObject toCopyFrom)
        {
            Picture other = (Picture)toCopyFrom;
            using (new Changing(this, "CopyGeometry"))
            {
                bitmap = other.bitmap;
                location = other.location;
                directionWidth = other.directionWidth;
                directionHeight = other.directionHeight;
                path = other.path;
            }
        }

        public override void Modify(ModOp m)
        {
            using (new Changing(this, "Modify"))
            {
                location = m * location;
                directionWidth = m * directionWidth;
                directionHeight = m * directionHeight;
            }
        }

        public override BoundingCube GetBoundingCube() => new BoundingCube(Corners());

        /// <summary>The image in its place; the frame where there is no image and when selected.</summary>
        public override void PaintTo3D(IPaintTo3D paintTo3D)
        {
            if (bitmap != null && !paintTo3D.SelectMode)
            {
                paintTo3D.RectangularBitmap(bitmap, location, directionWidth, directionHeight);
                return;
            }
            GeoPoint[] c = Corners();
            paintTo3D.SetColor(Color.Gray);
            paintTo3D.Polyline(c[0], c[1], c[2], c[3], c[0]);
        }
    }
}
