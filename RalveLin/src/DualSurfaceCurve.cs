/*
 * Pairs a 3D curve with two surfaces and its 2D curve on each, and answers every geometric query
 * by delegating to the 3D curve. Reverse and Trim also carry the 2D curves along, while Modify,
 * the end-point setters and Split act on the 3D curve alone. Cloning copies the curves but shares
 * the surfaces. The five fields are saved and restored by name for serialization.
 */
using System;
using System.Runtime.Serialization;
using RalveLin.GeoObject;

namespace RalveLin
{
    /// <summary>
    /// A 3D curve together with the two surfaces it lies on and its 2D curves there. As a curve it
    /// behaves like its 3D curve.
    /// </summary>
    [Serializable]
    public class DualSurfaceCurve : GeneralCurve, IDualSurfaceCurve
    {
        /// <summary>
        /// This is the object that all queries, setters and Modify act on; the 2D curves follow it
        /// only through Reverse and Trim.
        /// </summary>
        private ICurve curve3D;
        private ISurface surface1;
        private ICurve2D curve2D1;
        private ISurface surface2;
        private ICurve2D curve2D2;

        public DualSurfaceCurve(ICurve curve3D, ISurface surface1, ICurve2D curve2D1, ISurface surface2, ICurve2D curve2D2)
        {
            this.curve3D = curve3D;
            this.surface1 = surface1;
            this.curve2D1 = curve2D1;
            this.surface2 = surface2;
            this.curve2D2 = curve2D2;
        }

        public ICurve Curve3D => curve3D;
        public ISurface Surface1 => surface1;
        public ICurve2D Curve2D1 => curve2D1;
        public ISurface Surface2 => surface2;
        public ICurve2D Curve2D2 => curve2D2;
        /// <summary>
        /// Matches by reference, not by geometry: an equal but distinct surface gives null, and if
        /// both surfaces are the same object the first 2D curve is returned.
        /// </summary>
        public ICurve2D GetCurveOnSurface(ISurface surface)
        {
            if (ReferenceEquals(surface, surface1)) return curve2D1;
            if (ReferenceEquals(surface, surface2)) return curve2D2;
            return null;
        }

        protected override double[] GetBasePoints() => curve3D.GetSavePositions();
        public override GeoPoint PointAt(double position) => curve3D.PointAt(position);
        public override GeoVector DirectionAt(double position) => curve3D.DirectionAt(position);
        /// <summary>
        /// Setting an end point changes only the 3D curve; the 2D curves keep their old ends.
        /// </summary>
        public override GeoPoint StartPoint
        {
            get => curve3D.StartPoint;
            set => curve3D.StartPoint = value;
        }
        public override GeoPoint EndPoint
        {
            get => curve3D.EndPoint;
            set => curve3D.EndPoint = value;
        }
        public override double Length => curve3D.Length;
        public override double PositionOf(GeoPoint p) => curve3D.PositionOf(p);
        public override void Reverse()
        {
            curve3D.Reverse();
            curve2D1?.Reverse();
            curve2D2?.Reverse();
        }
        /// <summary>
        /// The 2D curves are trimmed with the same positions as the 3D curve and replaced by the
        /// results; a null 2D curve stays null.
        /// </summary>
        public override void Trim(double startPos, double endPos)
        {
            curve3D.Trim(startPos, endPos);
            curve2D1 = curve2D1?.Trim(startPos, endPos);
            curve2D2 = curve2D2?.Trim(startPos, endPos);
        }
        /// <summary>
        /// The pieces are the 3D curve's own pieces, so they carry no surfaces or 2D curves.
        /// </summary>
        public override ICurve[] Split(double position)
        {
            return curve3D.Split(position);
        }
        public override PlanarState GetPlanarState() => curve3D.GetPlanarState();
        public override Plane GetPlane() => curve3D.GetPlane();
        /// <summary>
        /// Curves are cloned, surfaces are shared with the original, as in CopyGeometry.
        /// </summary>
        public override IGeoObject Clone()
        {
            return new DualSurfaceCurve(curve3D.Clone(), surface1, curve2D1?.Clone(), surface2, curve2D2?.Clone());
        }
        public override void CopyGeometry(IGeoObject toCopyFrom)
        {
            DualSurfaceCurve o = (DualSurfaceCurve)toCopyFrom;
            curve3D = o.curve3D.Clone();
            surface1 = o.surface1;
            curve2D1 = o.curve2D1?.Clone();
            surface2 = o.surface2;
            curve2D2 = o.curve2D2?.Clone();
        }
        public override void Modify(ModOp m)
        {
            // the surfaces are moved by their owners, the parameter space stays the same
            curve3D.Modify(m);
        }
        public override BoundingCube GetBoundingCube() => curve3D.GetExtent();

        /// <summary>
        /// The keys must match those written by GetObjectData; a null 2D curve is stored and read
        /// back as null.
        /// </summary>
        protected DualSurfaceCurve(SerializationInfo info, StreamingContext context) : base(info, context)
        {
            curve3D = (ICurve)info.GetValue("Curve3D", typeof(ICurve));
            surface1 = (ISurface)info.GetValue("Surface1", typeof(ISurface));
            curve2D1 = (ICurve2D)info.GetValue("Curve2D1", typeof(ICurve2D));
            surface2 = (ISurface)info.GetValue("Surface2", typeof(ISurface));
            curve2D2 = (ICurve2D)info.GetValue("Curve2D2", typeof(ICurve2D));
        }
        public override void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            base.GetObjectData(info, context);
            info.AddValue("Curve3D", curve3D);
            info.AddValue("Surface1", surface1);
            info.AddValue("Curve2D1", curve2D1);
            info.AddValue("Surface2", surface2);
            info.AddValue("Curve2D2", curve2D2);
        }
    }
}
