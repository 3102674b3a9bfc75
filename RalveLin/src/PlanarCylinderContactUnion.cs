/*
 * Merges a shell of planar and cylindrical faces with a convex polyhedral shell, in the narrow
 * case where one cylinder passes through exactly one face of the polyhedron. The entry Build picks
 * whichever shell is convex and collects its outward planes. It hands them to the private Build,
 * which measures faces against those planes with Range and checks that every intruding face shares
 * one cylinder. It then cuts that cylinder and the coplanar cap along their single elliptical
 * section, sews the pieces with the kept contact faces, rebuilds parameter curves and accepts the
 * shell only after strict solid validation. Results are 1 for success, 0 when the case does not
 * apply and -1 when it applies but the build fails.
 */
using System.Linq;

namespace RalveLin;

internal static class PlanarCylinderContactUnion
{
    /// <summary>
    /// Returns 0 when neither shell is a convex polyhedron, otherwise the private Build's result,
    /// with result set only on 1. The second shell is tried as the convex one first, so when both
    /// are convex the first shell is the one treated as carrying the cylinder.
    /// </summary>
    internal static int Build(
        System.Collections.Generic.List<RalveLin.GeoObject.Face> contactFaces,
        RalveLin.GeoObject.Shell first,
        RalveLin.GeoObject.Shell second,
        double tolerance,
        out RalveLin.GeoObject.Shell result)
    {
        result = null;
        Plane[] planes;
        if (ConvexPlanes(second, tolerance, out planes))
            return Build(contactFaces, first, second, planes, tolerance, out result);
        if (ConvexPlanes(first, tolerance, out planes))
            return Build(contactFaces, second, first, planes, tolerance, out result);
        return 0;
    }

    /// <summary>
    /// Succeeds only for shells of at least four faces, all planar. Each plane is flipped to point
    /// outward. The shell counts as convex when no vertex lies more than tol on the positive side
    /// of any face plane; a cube passes, while an L-shaped prism fails because the far arm lies
    /// beyond the plane of the other arm's inner face.
    /// </summary>
    private static bool ConvexPlanes(RalveLin.GeoObject.Shell shell, double tol, out Plane[] planes)
    {
        planes = null;
        if (shell.Faces.Length < 4 || shell.Faces.Any(f => !(f.Surface is RalveLin.GeoObject.PlaneSurface)))
            return false;
        planes = shell.Faces.Select(f =>
        {
            var p = ((RalveLin.GeoObject.PlaneSurface)f.Surface).Plane;
            if (!f.OrientedOutward)
                p.Reverse();
            return p;
        }).ToArray();
        return planes.All(p => shell.Vertices.All(v => p.Distance(v.Position) <= tol));
    }

    /// <summary>
    /// Gives the extent of the face along the plane's normal, read as the z range of its boundary
    /// edges after mapping them into the plane's local frame; a face with Min &gt;= -tol lies on or
    /// outside the plane. An edge whose curve is not an IGeoObject throws, which the private Build
    /// turns into -1.
    /// </summary>
    private static (double Min, double Max) Range(
        RalveLin.GeoObject.Face face,
        Plane plane)
    {
        var transformation = plane.ModOpToGlobal.GetInverse();
        var box = BoundingCube.EmptyBoundingCube;
        foreach (var edge in face.Edges)
        {
            if (edge.Curve3D is not RalveLin.GeoObject.IGeoObject)
                throw new System.InvalidOperationException("Unsupported boundary");
            var local = edge.Curve3D.CloneModified(transformation);
            box.MinMax(((RalveLin.GeoObject.IGeoObject)local).GetExtent(0));
        }
        return (box.Zmin, box.Zmax);
    }

    /// <summary>
    /// True when at least one plane has the whole face on or beyond it within tol, so the face
    /// cannot reach into the convex solid; a face inside every plane, or straddling every plane it
    /// does not lie inside, returns false.
    /// </summary>
    private static bool Outside(
        RalveLin.GeoObject.Face face,
        Plane[] planes,
        double tol)
    {
        return planes.Any(p => Range(face, p).Min >= -tol);
    }

    /// <summary>
    /// Tests for the same infinite circular cylinder: both real cylinders, RadiusX equal within
    /// tol, axes parallel or antiparallel to within 1e-10 in the cosine, and b's location at most
    /// tol from a's axis line. The axial part of the offset is discarded, so cylinders located at
    /// different heights along one axis still match.
    /// </summary>
    private static bool SameCylinder(
        RalveLin.GeoObject.CylindricalSurface a,
        RalveLin.GeoObject.CylindricalSurface b,
        double tol)
    {
        var axis = a.Axis.Normalized;
        var offset = b.Location - a.Location;
        if (a.IsRealCylinder && b.IsRealCylinder && System.Math.Abs(a.RadiusX - b.RadiusX) <= tol &&
            System.Math.Abs(axis * b.Axis.Normalized) > 1 - 1e-10)
        {
            return (offset - offset * axis * axis).Length <= tol;
        }
        return false;
    }

    /// <summary>
    /// Perpendicular distance from point to the axis line, found by removing the axial component of
    /// the offset; with axis Z through the origin, point (3,4,7) gives 5.
    /// </summary>
    private static double RadiusAt(
        RalveLin.GeoObject.CylindricalSurface surface,
        GeoPoint point)
    {
        var axis = surface.Axis.Normalized;
        var offset = point - surface.Location;
        return (offset - offset * axis * axis).Length;
    }

    /// <summary>
    /// Checks that the face boundary stays within the cylinder: both endpoints of each line edge
    /// must lie within RadiusX + tol of the axis, and each ellipse edge must be the cylinder's own
    /// circle when seen along the axis. Any other curve type fails the test.
    /// </summary>
    private static bool InsideCylinder(
        RalveLin.GeoObject.Face face,
        RalveLin.GeoObject.CylindricalSurface cylinder,
        double tol)
    {
        var axis = cylinder.Axis.Normalized;
        foreach (var edge in face.Edges)
        {
            switch (edge.Curve3D)
            {
                case RalveLin.GeoObject.Line line:
                    if (RadiusAt(cylinder, line.StartPoint) > cylinder.RadiusX + tol ||
                        RadiusAt(cylinder, line.EndPoint) > cylinder.RadiusX + tol)
                        return false;
                    break;
                case RalveLin.GeoObject.Ellipse ellipse:
                    var major = ellipse.MajorAxis;
                    var minor = ellipse.MinorAxis;
                    // Removing the axial part turns a tilted ellipse into its footprint across the
                    // cylinder. That footprint matches the cylinder only when the centre is on the
                    // axis and both projected axis vectors have length RadiusX and stay
                    // perpendicular.
                    major -= major * axis * axis;
                    minor -= minor * axis * axis;
                    if (RadiusAt(cylinder, ellipse.Center) > tol ||
                        System.Math.Abs(major.Length - cylinder.RadiusX) > tol ||
                        System.Math.Abs(minor.Length - cylinder.RadiusX) > tol ||
                        System.Math.Abs(major * minor) > tol * cylinder.RadiusX)
                        return false;
                    break;
                default:
                    return false;
            }
        }
        return true;
    }

    /// <summary>
    /// Returns a clone whose edges carry parameter curves re-projected onto its surface at a tenth
    /// of tol. Each curve is shifted by AdjustPeriodic into the period range of the source face's
    /// area and reversed for edges that run against the face. The outline and holes are then passed
    /// back to Set unchanged, so the face is set up again from the refreshed curves.
    /// </summary>
    private static RalveLin.GeoObject.Face ExactCylinderFace(
        RalveLin.GeoObject.Face source,
        double tol)
    {
        var result = (RalveLin.GeoObject.Face)source.Clone();
        var area = source.Area.GetExtent();
        foreach (var edge in result.Edges)
        {
            var forward = edge.Forward(result);
            var curve = result.Surface.GetProjectedCurve(edge.Curve3D, tol * 0.1);
            RalveLin.GeoObject.SurfaceHelper.AdjustPeriodic(result.Surface, area, curve);
            if (!forward) curve.Reverse();
            // An edge stores separate curves for its two faces, so only the slot belonging to this
            // face is rewritten.
            if (edge.PrimaryFace == result)
                edge.SetPrimary(result, curve, forward);
            else
                edge.SetSecondary(result, curve, forward);
        }
        result.Set(
            result.Surface,
            result.OutlineEdges,
            System.Linq.Enumerable.Select(
                Enumerable.Range(0, result.HoleCount),
                i => result.HoleEdges(i)).ToArray(),
            false,
            true);
        return result;
    }

    /// <summary>
    /// source holds the planar and cylindrical faces and planes are the outward planes of convex;
    /// contactFaces are the faces that are trimmed, dropped or kept for the result.
    /// </summary>
    private static int Build(
        System.Collections.Generic.List<RalveLin.GeoObject.Face> contactFaces,
        RalveLin.GeoObject.Shell source,
        RalveLin.GeoObject.Shell convex,
        Plane[] planes,
        double tol,
        out RalveLin.GeoObject.Shell result)
    {
        result = null;
        try
        {
            // Other surface types, a source that lies wholly beyond one plane, or a source whose
            // every face is outside some plane leave no intrusion to handle, and each returns 0.
            if (source.Faces.Any(f => f.Surface is not RalveLin.GeoObject.PlaneSurface &&
                                      f.Surface is not RalveLin.GeoObject.CylindricalSurface))
                return 0;
            if (planes.Any(p => source.Faces.All(f => Range(f, p).Min >= -tol)))
                return 0;
            if (source.Faces.All(f => Outside(f, planes, tol)))
                return 0;
            // From here a mismatch returns -1. Only cylindrical faces that reach into the convex
            // solid count, and all of them must lie on the first one's cylinder.
            var intruding = source.Faces.Where(f => f.Surface is RalveLin.GeoObject.CylindricalSurface && !Outside(f, planes, tol)).ToArray();
            Log("intruding=" + intruding.Length.ToString());
            if (intruding.Length == 0)
                return -1;
            var cylinder = (RalveLin.GeoObject.CylindricalSurface)intruding[0].Surface;
            if (intruding.Any(f => !SameCylinder(cylinder, (RalveLin.GeoObject.CylindricalSurface)f.Surface, tol)))
                return -1;
            // The family holds every source face on that cylinder, including faces outside the
            // convex solid, so the crossing test sees the cylinder's full extent. A plane crosses
            // when the family reaches more than tol to both of its sides, and exactly one such
            // plane is allowed, as with a peg entering one face of a box.
            var family = source.Faces.Where(f => f.Surface is RalveLin.GeoObject.CylindricalSurface surface &&
                                                 SameCylinder(cylinder, surface, tol)).Select(f => ExactCylinderFace(f, tol)).ToArray();
            var crossing = Enumerable.Range(0, planes.Length).Where(i =>
                family.Min(f => Range(f, planes[i]).Min) < -tol &&
                family.Max(f => Range(f, planes[i]).Max) > tol).ToArray();
            Log("family=" + family.Length.ToString() + " crossing=" + string.Join(",", crossing));
            if (crossing.Length != 1)
                return -1;
            var cutPlane = planes[crossing[0]];
            var cutSupport = new RalveLin.GeoObject.PlaneSurface(cutPlane);
            var sections = new System.Collections.Generic.List<RalveLin.GeoObject.ICurve>();
            // Only family faces that straddle the cut plane are intersected. Curves matching an
            // earlier one within tol are dropped, so a section produced by two faces counts once,
            // and exactly one elliptical curve is required.
            foreach (var cv in family.Where(f => Range(f, cutPlane).Min < -tol && Range(f, cutPlane).Max > tol)
                                     .SelectMany(f => f.GetPlaneIntersection(cutSupport)))
                if (!sections.Any(existing => existing.SameGeometry(cv, tol))) sections.Add(cv);
            var section = sections.ToArray();
            Log("sections=" + section.Length.ToString());
            foreach (var curve in section)
                Log("section " + curve.GetType().Name + " " + curve.StartPoint.ToString() + " / " + curve.PointAt(0.5).ToString() + " / " + curve.EndPoint.ToString());
            if (section.Length != 1 || !(section[0] is RalveLin.GeoObject.Ellipse))
                return -1;
            var target = section[0];
            var pieces = new System.Collections.Generic.List<RalveLin.GeoObject.Face>();
            var domains = new System.Collections.Generic.Dictionary<RalveLin.GeoObject.Face, BoundingRect>();
            int sideCount = 0, capCount = 0, removed = 0;
            // Same-cylinder faces wholly on the inner side of the cut plane are dropped.
            // Same-cylinder faces and faces coplanar with the cut plane are split along the
            // section. Other faces reaching into the convex solid are dropped if they lie wholly
            // inside it, otherwise the build fails. The remaining faces are kept, apart from the
            // caps tested below.
            foreach (var original in contactFaces)
            {
                var old = original.Surface is RalveLin.GeoObject.CylindricalSurface cs && SameCylinder(cylinder, cs, tol)
                    ? ExactCylinderFace(original, tol) : original;
                var sameCylinder = old.Surface is RalveLin.GeoObject.CylindricalSurface oldCylinder &&
                                   SameCylinder(cylinder, oldCylinder, tol);
                var cutPlaneFace = old.Surface is RalveLin.GeoObject.PlaneSurface plane &&
                                   Precision.SameDirection(plane.Normal, cutPlane.Normal, false) &&
                                   System.Math.Abs(cutPlane.Distance(plane.Location)) < tol;
                if (sameCylinder && Range(old, cutPlane).Max <= tol)
                {
                    ++removed; continue;
                }
                if (sameCylinder || cutPlaneFace)
                {
                    // The section ellipse is projected into this face's parameter space; on the
                    // cylinder it is also shifted into the period of the face's area so the
                    // splitting border lines up with that area. A null split fails the build.
                    var curve = old.Surface.GetProjectedCurve(target, tol * 0.1);
                    if (sameCylinder)
                        RalveLin.GeoObject.SurfaceHelper.AdjustPeriodic(old.Surface, old.Area.GetExtent(), curve);
                    var split = old.Area.Split(new RalveLin.Shapes.Border(curve));
                    if (split == null)
                        return -1;
                    foreach (var shape in split.SimpleShapes)
                    {
                        // Each region is classified by one interior point. Cylinder regions
                        // survive only beyond the cut plane, outside the convex solid, and
                        // cut-plane regions survive only beyond the cylinder radius, leaving the
                        // face with the hole where the cylinder passes.
                        var point = old.Surface.PointAt(shape.GetSomeInnerPoint());
                        var keep = sameCylinder
                            ? cutPlane.Distance(point) > tol
                            : RadiusAt(cylinder, point) > cylinder.RadiusX + tol;
                        if (!keep) { ++removed; continue; }
                        // New faces get a cloned surface and the source attributes, and are
                        // flipped back if MakeFace chose the opposite orientation. Their parameter
                        // extent is stored in domains for the periodic adjustment after sewing.
                        var piece = RalveLin.GeoObject.Face.MakeFace(old.Surface.Clone(), shape);
                        piece.CopyAttributes(old);
                        if (piece.OrientedOutward != old.OrientedOutward)
                            piece.ReverseOrientation();
                        pieces.Add(piece);
                        domains[piece] = shape.GetExtent();
                        if (sameCylinder) ++sideCount; else ++capCount;
                    }
                    continue;
                }
                if (!Outside(old, planes, tol))
                {
                    if (!planes.All(p => Range(old, p).Max <= tol))
                    {
                        Log("unsupported partial face " + old.Surface.GetType().Name);
                        return -1;
                    }
                    ++removed; continue;
                }
                // A planar face coplanar with an oppositely facing planar source face, with its
                // boundary on or inside the cylinder, is also dropped, removing a cap that a
                // source face meets from the other side.
                if (old.Surface is RalveLin.GeoObject.PlaneSurface cap &&
                    source.Faces.Any(f => f.Surface is RalveLin.GeoObject.PlaneSurface other &&
                                          Precision.SameDirection(other.Normal, cap.Normal, false) &&
                                          System.Math.Abs(other.Plane.Distance(cap.Location)) < tol &&
                                          other.Normal.Normalized * cap.Normal.Normalized < -0.99) &&
                    InsideCylinder(old, cylinder, tol))
                    ++removed;
                else
                    pieces.Add((RalveLin.GeoObject.Face)old.Clone());
            }
            Log("pieces=" + sideCount.ToString() + "/" + capCount.ToString() + " removed=" + removed.ToString());
            // Success needs exactly one trimmed cylinder piece, one trimmed cut-plane piece and at
            // least two dropped faces or regions.
            if (sideCount != 1 || capCount != 1 || removed < 2)
                return -1;
            // Sewing must close every edge apart from poles; a null shell or any open edge fails.
            var shell = RalveLin.GeoObject.Shell.SewFacesTopology(pieces.ToArray(), tol);
            Log("sewn open=" + shell?.OpenEdgesExceptPoles.Length.ToString());
            if (shell == null || shell.OpenEdgesExceptPoles.Length != 0)
                return -1;
            // Each split face re-projects its edge curves after sewing. On periodic surfaces the
            // curves are shifted into the recorded domain, so they agree with the region the face
            // was made from.
            foreach (var face in shell.Faces.Where(f => domains.ContainsKey(f)))
            {
                foreach (var edge in face.Edges)
                {
                    var forward = edge.Forward(face);
                    var curve = face.Surface.GetProjectedCurve(edge.Curve3D, tol * 0.1);
                    if (face.Surface.IsUPeriodic || face.Surface.IsVPeriodic)
                        RalveLin.GeoObject.SurfaceHelper.AdjustPeriodic(face.Surface, domains[face], curve);
                    if (!forward) curve.Reverse();
                    if (edge.PrimaryFace == face) edge.SetPrimary(face, curve, forward);
                    else edge.SetSecondary(face, curve, forward);
                }
                face.Set(
                    face.Surface,
                    face.OutlineEdges,
                    System.Linq.Enumerable.Select(Enumerable.Range(0, face.HoleCount), i => face.HoleEdges(i)).ToArray(),
                    false,
                    true);
            }
            shell.RebindTopologyOwners();
            // The shell is accepted only if a solid made from it passes strict validation, and the
            // validation message is logged on failure.
            if (!RalveLin.GeoObject.BRepDiagnostics.ValidateSolidStrict(RalveLin.GeoObject.Solid.MakeSolid(shell), tol, out var message))
            {
                Log(message);
                return -1;
            }
            result = shell;
            return 1;
        }
        catch (System.Exception ex) when (ex is not System.Threading.ThreadAbortException)
        {
            Log(ex.ToString());
            return -1;
        }
    }

    /// <summary>
    /// Writes to standard error only when the IXVITO_TRACE_PLANAR_CONTACT environment variable is
    /// exactly 1; any other value, or none, keeps it silent.
    /// </summary>
    internal static void Log(string message)
    {
        if (System.Environment.GetEnvironmentVariable("IXVITO_TRACE_PLANAR_CONTACT") == "1")
            System.Console.Error.WriteLine("[PlanarCylinderContactUnion] " + message);
    }
}
