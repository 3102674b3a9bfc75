using System.Collections.Generic;

namespace RalveLin.GeoObject
{
    public partial class Dimension
    {
        private double valueScaleFactor = 1.0;

        /// <summary>
        /// The factor between the drawn length and the value the dimension shows (a dimension on paper of a view at
        /// scale 1:50 shows 50 times its paper length); 1 by default.
        /// </summary>
        public double ValueScaleFactor
        {
            get => valueScaleFactor;
            set { using (new Changing(this, "ValueScaleFactor")) { valueScaleFactor = value; } }
        }

        /// <summary>
        /// The elbows of a leader: the points the leader line passes between its first point (where it points to) and the
        /// text; replaces the earlier elbows.
        /// </summary>
        public void SetLeaderPoints(IEnumerable<GeoPoint> elbows)
        {
            using (new Changing(this, "SetLeaderPoints"))
            {
                while (PointCount > 1) RemovePoint(PointCount - 1);
                if (elbows != null) foreach (GeoPoint p in elbows) AddPoint(p);
            }
        }
    }
}
