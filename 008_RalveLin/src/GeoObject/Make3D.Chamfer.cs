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
            Shell res = BRepOperation.ChamferEdges(primaryFace, edges, primaryDist, secondaryDist);
            if (source == null || res == null) return null;
            double precision = System.Math.Max(Precision.eps, source.GetExtent(0.0).Size * 1e-6);
            chamferFaces = Shell.FromFaces(res.Faces.Where(f => !source.Faces.Any(o => o.Surface.SameGeometry(o.Domain, f.Surface, f.Domain, precision, out ModOp2D _))).Select(f => (Face)f.Clone()).ToArray());
            return new IGeoObject[] { res };
        }
    }
}
