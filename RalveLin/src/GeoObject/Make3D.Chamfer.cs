using System.Linq;

namespace RalveLin.GeoObject
{
    public partial class Make3D
    {
        /// <summary>
        /// Chamfers the edges of the shell of <paramref name="primaryFace"/>: the chamfer is set back by
        /// <paramref name="primaryDist"/> on the primary face and by <paramref name="secondaryDist"/> on the other face of
        /// each edge. Returns the chamfered shell (null if the chamfer could not be made); <paramref name="chamferFaces"/>
        /// gets the new chamfer faces.
        /// </summary>
        public static IGeoObject[] MakeChamfer(Face primaryFace, Edge[] edges, double primaryDist, double secondaryDist, out Shell chamferFaces)
        {
            chamferFaces = null;
            Shell source = primaryFace?.Owner as Shell;
            if (source == null || edges == null) return null;
            Shell res = BRepOperation.ChamferEdges(primaryFace, edges, primaryDist, secondaryDist);
            double precision = System.Math.Max(Precision.eps, source.GetExtent(0.0).Size * 1e-6);
            if (res == null && edges.Length > 1)
            {
                // edges that make no chain or loop the engine takes at once (e.g. the edges at a corner) are chamfered
                // one after the other, each on the result of the previous one: the part of the selected edge that is
                // left there, set back by primaryDist on the face on the primary face's surface
                res = source;
                foreach (Edge selected in edges)
                {
                    ICurve curve = selected.Curve3D;
                    bool OnSelected(GeoPoint p)
                    {
                        double t = curve.PositionOf(p);
                        return t > -1e-6 && t < 1.0 + 1e-6 && (curve.PointAt(t) | p) < precision;
                    }
                    Edge edge = res.Edges.FirstOrDefault(e => e.Curve3D != null && OnSelected(e.Curve3D.StartPoint) && OnSelected(e.Curve3D.EndPoint) && OnSelected(e.Curve3D.PointAt(0.5)));
                    // the other half of a rim that an earlier half was widened to (BRepOperation.ChamferEdges) is cut already
                    if (edge == null && curve is Ellipse circle && edges.TakeWhile(o => o != selected).Any(o => o.Curve3D is Ellipse done &&
                        (done.Center | circle.Center) < precision && System.Math.Abs(done.Radius - circle.Radius) < precision)) continue;
                    if (edge == null) return null;
                    Face primary = edge.Faces.FirstOrDefault(f => f.SameSurface(primaryFace)) ?? edge.PrimaryFace;
                    res = BRepOperation.ChamferEdges(primary, new Edge[] { edge }, primaryDist, secondaryDist);
                    if (res == null) return null;
                }
            }
            if (res == null) return null;
            chamferFaces = Shell.FromFaces(res.Faces.Where(f => !source.Faces.Any(o => o.Surface.SameGeometry(o.Domain, f.Surface, f.Domain, precision, out ModOp2D _))).Select(f => (Face)f.Clone()).ToArray());
            return new IGeoObject[] { res };
        }
    }
}
