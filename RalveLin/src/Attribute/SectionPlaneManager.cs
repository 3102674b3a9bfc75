using System.Linq;
using RalveLin.GeoObject;

namespace RalveLin.Attribute
{
    /// <summary>
    /// Section planes are blocks (a rectangle in the plane) marked by user data that holds the
    /// plane and its size. A model has at most one active section plane; a live one cuts the
    /// display: points in front of the plane (on the side of its normal) are hidden.
    /// </summary>
    public static class SectionPlaneManager
    {
        private const string MarkerKey = "RalveLin.SectionPlane";
        private const string ActiveKey = "RalveLin.SectionPlane.Active";
        private const string LiveKey = "RalveLin.SectionPlane.Live";
        private const string FlippedKey = "RalveLin.SectionPlane.Flipped";

        /// <summary>A new section plane marker of the given size, centred at the plane's location.</summary>
        public static Block Create(Plane plane, double width, double height)
        {
            Block block = Block.Construct();
            block.Name = "Section plane";
            UpdateGeometry(block, plane, width, height);
            return block;
        }

        public static bool IsMarker(Block block) => block?.UserData.GetData(MarkerKey) is double[];

        public static bool IsSectionPlane(IGeoObject geoObject) => geoObject is Block block && IsMarker(block);

        /// <summary>Sets plane and size and rebuilds the rectangle.</summary>
        public static void UpdateGeometry(Block block, Plane plane, double width, double height)
        {
            GeoPoint c = plane.Location;
            GeoVector dx = 0.5 * width * plane.DirectionX, dy = 0.5 * height * plane.DirectionY;
            GeoPoint[] corners = { c - dx - dy, c + dx - dy, c + dx + dy, c - dx + dy };
            GeoObjectList lines = new GeoObjectList();
            for (int i = 0; i < 4; i++) lines.Add(Line.MakeLine(corners[i], corners[(i + 1) % 4]));
            block.Set(lines);
            block.RefPoint = c;
            block.SetUserDataValue(MarkerKey, new double[] { c.x, c.y, c.z, plane.DirectionX.x, plane.DirectionX.y, plane.DirectionX.z, plane.DirectionY.x, plane.DirectionY.y, plane.DirectionY.z, width, height });
        }

        /// <summary>The plane (normal reversed when flipped) and size of a section plane marker.</summary>
        public static bool TryGetPlane(Block block, out Plane plane, out double width, out double height)
        {
            plane = Plane.XYPlane;
            width = height = 0.0;
            if (!(block?.UserData.GetData(MarkerKey) is double[] d) || d.Length < 11) return false;
            GeoVector dirY = new GeoVector(d[6], d[7], d[8]);
            plane = new Plane(new GeoPoint(d[0], d[1], d[2]), new GeoVector(d[3], d[4], d[5]), IsFlipped(block) ? -dirY : dirY);
            width = d[9];
            height = d[10];
            return true;
        }

        public static bool IsLive(Block block) => block?.UserData.GetData(LiveKey) is bool b && b;

        public static void SetLive(Block block, bool live) => block.SetUserDataValue(LiveKey, live);

        public static bool IsFlipped(Block block) => block?.UserData.GetData(FlippedKey) is bool b && b;

        public static void SetFlipped(Block block, bool flipped) => block.SetUserDataValue(FlippedKey, flipped);

        public static bool IsActive(Block block) => block?.UserData.GetData(ActiveKey) is bool b && b;

        /// <summary>Makes this section plane the model's active one (the others become inactive).</summary>
        public static void SetActive(Model model, Block section)
        {
            foreach (Block other in model.OfType<Block>().Where(IsMarker))
            {
                if (!ReferenceEquals(other, section) && IsActive(other)) other.SetUserDataValue(ActiveKey, false);
            }
            section.SetUserDataValue(ActiveKey, true);
        }

        /// <summary>The plane of the model's active live section plane (what lies on its normal's side is cut away).</summary>
        public static bool TryGetLivePlane(Model model, out Plane plane)
        {
            plane = Plane.XYPlane;
            Block section = model?.OfType<Block>().FirstOrDefault(b => IsMarker(b) && IsActive(b) && IsLive(b));
            return section != null && TryGetPlane(section, out plane, out _, out _);
        }

        /// <summary>False when the model's active live section plane cuts the point away.</summary>
        public static bool IsPointVisible(Model model, GeoPoint point)
        {
            if (model == null) return true;
            foreach (Block section in model.OfType<Block>().Where(IsMarker))
            {
                if (!IsActive(section) || !IsLive(section)) continue;
                if (TryGetPlane(section, out Plane plane, out _, out _) && plane.Distance(point) > Precision.eps) return false;
            }
            return true;
        }
    }
}
