using System;
using System.Drawing;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// Finds the point to snap to near the mouse position: each object offers its candidate points
    /// through Check (in FindSnapPoint); the candidate closest to the mouse within the maximum
    /// distance wins, a better kind (SnapHierarchy) wins over a closer one.
    /// </summary>
    public class SnapPointFinder
    {
        /// <summary>
        /// The snap modes the user switched on (bit flags).
        /// </summary>
        [Flags]
        public enum SnapModes
        {
            SNAP_POINT = 0x1,
            ON_LINE = 0x2,
            CENTER = 0x4,
            TANGENT = 0x8,
            OR_POINT = 0x10,
            IN = 0x20,
            GRID = 0x40,
            SURFACE = 0x80,
            Ortho = 0x100
        }

        /// <summary>
        /// The kind of point that was snapped to.
        /// </summary>
        public enum DidSnapModes
        {
            DidNotSnap,
            None,
            KeyboardInput,
            DidSnapToGridPoint,
            DidSnapToFaceSurface,
            DidSnapSurfacePoint,
            DidSnapToObjectPoint,
            DidSnapFoot,
            DidSnapToDropPoint,
            DidSnapOrthoPoint,
            DidSnapProjPoint,
            DidSnapCurveInterMedian,
            DidSnapCenter,
            DidSnapToObjectCenter,
            DidSnapCurveEnd,
            DidSnapPoint,
            DidSnapToObjectSnapPoint,
            DidSnapFeaturePoint,
            DidSnapFeaturePoint1,
            DidSnapFeaturePoint2,
            DidSnapFeaturePoint3,
            DidSnapFeaturePoint4,
            DidSnapFeaturePoint5,
            DidSnapFeaturePoint6,
            DidSnapFeaturePoint7
        }

        private PointF mousePoint;
        private int maxDistance;
        private SnapModes snapModes;
        private double bestDistance;

        public SnapPointFinder()
        {
            DidSnap = DidSnapModes.DidNotSnap;
        }

        /// <summary>
        /// Starts a search at the mouse position (window coordinates) with the given snap modes and
        /// maximum distance in pixels.
        /// </summary>
        public void Init(System.Drawing.Point mousePoint, Projection projection, SnapModes snapModes, int maxDistance)
        {
            this.mousePoint = new PointF(mousePoint.X, mousePoint.Y);
            this.maxDistance = maxDistance;
            this.snapModes = snapModes;
            Projection = projection;
            SourcePoint3D = projection.DrawingPlanePoint(mousePoint);
            DidSnap = DidSnapModes.DidNotSnap;
            SnapPoint = GeoPoint.Invalid;
            SnapObject = null;
            bestDistance = double.MaxValue;
        }

        public Projection Projection { get; private set; }

        /// <summary>
        /// The mouse position on the drawing plane.
        /// </summary>
        public GeoPoint SourcePoint3D { get; private set; }

        public GeoPoint BasePoint { get; set; }

        public bool BasePointValid { get; set; }

        public FilterList FilterList { get; set; }

        /// <summary>
        /// Further condition on candidate points (e.g. not cut away by a section plane).
        /// </summary>
        public Func<GeoPoint, bool> AcceptPoint { get; set; }

        public DidSnapModes DidSnap { get; private set; }

        public GeoPoint SnapPoint { get; private set; }

        public IGeoObject SnapObject { get; internal set; }

        public bool SnapToObjectSnapPoint
        {
            get { return (snapModes & SnapModes.SNAP_POINT) != 0; }
        }

        public bool SnapToObjectPoint
        {
            get { return (snapModes & SnapModes.ON_LINE) != 0; }
        }

        public bool SnapToObjectCenter
        {
            get { return (snapModes & SnapModes.CENTER) != 0; }
        }

        public bool SnapToDropPoint
        {
            get { return (snapModes & SnapModes.OR_POINT) != 0; }
        }

        public bool SnapToTangentPoint => (snapModes & SnapModes.TANGENT) != 0;

        public bool SnapToIntersectionPoint => (snapModes & SnapModes.IN) != 0;

        public bool SnapToFaceSurface => (snapModes & SnapModes.SURFACE) != 0;

        /// <summary>
        /// True if the object takes part in the search (not filtered out).
        /// </summary>
        public bool Accept(IGeoObject go)
        {
            return go != null && (FilterList == null || FilterList.Accept(go));
        }

        /// <summary>
        /// The rank of a snap kind: a candidate of a higher rank replaces a closer one of a lower rank.
        /// </summary>
        public int SnapHierarchy(DidSnapModes mode)
        {
            switch (mode)
            {
                case DidSnapModes.DidNotSnap:
                case DidSnapModes.None:
                    return 0;
                case DidSnapModes.DidSnapToGridPoint:
                    return 1;
                case DidSnapModes.DidSnapToFaceSurface:
                case DidSnapModes.DidSnapSurfacePoint:
                    return 2;
                case DidSnapModes.DidSnapToObjectPoint:
                    return 3;
                case DidSnapModes.DidSnapFoot:
                case DidSnapModes.DidSnapToDropPoint:
                case DidSnapModes.DidSnapOrthoPoint:
                case DidSnapModes.DidSnapProjPoint:
                    return 4;
                case DidSnapModes.DidSnapCurveInterMedian:
                case DidSnapModes.DidSnapCenter:
                case DidSnapModes.DidSnapToObjectCenter:
                    return 5;
                case DidSnapModes.KeyboardInput:
                    return 7;
                default:
                    return 6;
            }
        }

        /// <summary>
        /// Offers a candidate point of the object: taken if it is within the maximum distance of the
        /// mouse and better than the current snap point.
        /// </summary>
        public void Check(GeoPoint p, IGeoObject go, DidSnapModes mode)
        {
            if (Projection == null || !p.IsValid) return;
            if (AcceptPoint != null && !AcceptPoint(p)) return;
            PointF w = Projection.ProjectF(p);
            double dx = w.X - mousePoint.X, dy = w.Y - mousePoint.Y;
            double d = Math.Sqrt(dx * dx + dy * dy);
            if (d > maxDistance) return;
            int rank = SnapHierarchy(mode), bestRank = SnapHierarchy(DidSnap);
            if (rank > bestRank || (rank == bestRank && d < bestDistance))
            {
                DidSnap = mode;
                SnapPoint = p;
                SnapObject = go;
                bestDistance = d;
            }
        }
    }
}
