/*
 * Builds 3D bodies from curves: ruled shells or solids between two paths, and lofted shells or
 * solids through a list of profile paths, optionally steered by a guide path. MakeRuledShellX
 * clones both paths, matches their curve counts, aligns their winding and start curve, then builds
 * one four-edge face per curve pair and, for a solid, two planar caps. MakeLoft runs
 * TryPrepareLoftSections, tries the exact two-section route through MakeRuledSolid, then builds
 * NURBS patch faces, connects them, adds oriented caps and validates the shell. Failing steps
 * return null rather than throw; a ThreadAbortException is rethrown. Further helpers translate
 * faces, collect boundary loops and pick a surface for a linear extrusion.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using RalveLin.Shapes;
using RalveLin.Curve2D;

namespace RalveLin.GeoObject
{
    public partial class Make3D
    {
        /// <summary>
        /// Makes a copy of the lower face moved by extrusion. The surface is cloned and translated,
        /// each loop edge gets a translated 3D curve, and the lower 2D parameter curve is reused
        /// unchanged. That relies on the translated surface keeping the lower surface's parameter
        /// space. Returns null on any missing face, surface, loop or curve. On failure upperLoops
        /// may be null or only partly filled.
        /// </summary>
        private static Face BuildTranslatedFaceFromBoundary(Face lower, Edge[][] lowerLoops, GeoVector extrusion, out Edge[][] upperLoops)
        {
            upperLoops = null;
            if (lower == null || lower.Surface == null || lowerLoops == null || lowerLoops.Length == 0)
                return null;
            ISurface upperSurface = lower.Surface.Clone();
            if (upperSurface == null)
                return null;
            upperSurface.Modify(ModOp.Translate(extrusion));
            Face upper = Face.Construct();
            upperLoops = new Edge[lowerLoops.Length][];
            for (int loop = 0; loop < lowerLoops.Length; ++loop)
            {
                Edge[] lowerLoop = lowerLoops[loop];
                if (lowerLoop == null || lowerLoop.Length == 0)
                    return null;
                Edge[] upperLoop = new Edge[lowerLoop.Length];
                for (int e = 0; e < lowerLoop.Length; ++e)
                {
                    ICurve2D curve2d = lowerLoop[e].Curve2D(lower);
                    if (curve2d == null || lowerLoop[e].Curve3D == null)
                        return null;
                    ICurve curve3d = lowerLoop[e].Curve3D.CloneModified(ModOp.Translate(extrusion));
                    if (curve3d == null)
                        return null;
                    // Each new edge is bound only to the upper face. Edges to neighbouring faces
                    // are not linked here.
                    upperLoop[e] = new Edge(upper, curve3d, upper, curve2d.Clone(), true);
                }
                upperLoops[loop] = upperLoop;
            }
            // Loop 0 is the outline and the rest are holes, the layout GetFaceBoundaryLoops
            // produces. A single loop gives an empty hole array.
            Edge[][] holes = new Edge[upperLoops.Length - 1][];
            for (int i = 1; i < upperLoops.Length; ++i)
                holes[i - 1] = upperLoops[i];
            upper.Set(upperSurface, upperLoops[0], holes, false, true);
            // The upper face takes the lower face's orientation flag, so both faces have their
            // normals pointing the same way.
            upper.OrientedOutward = lower.OrientedOutward;
            return upper;
        }

        /// <summary>
        /// Returns the face's loops with the outline at index 0 and hole i at index i + 1. A face
        /// with two holes gives three loops. Null when the face, its outline or any hole has no
        /// edges.
        /// </summary>
        private static Edge[][] GetFaceBoundaryLoops(Face face)
        {
            if (face == null)
                return null;
            Edge[] outline = face.OutlineEdges;
            if (outline == null || outline.Length == 0)
                return null;
            Edge[][] loops = new Edge[face.HoleCount + 1][];
            loops[0] = outline;
            for (int i = 0; i < face.HoleCount; ++i)
            {
                Edge[] hole = face.HoleEdges(i);
                if (hole == null || hole.Length == 0)
                    return null;
                loops[i + 1] = hole;
            }
            return loops;
        }

        /// <summary>
        /// Sums the edge counts of all non-null loops. For example, an outline of 4 edges and a
        /// hole of 3 gives 7. A null array gives 0.
        /// </summary>
        private static int CountBoundaryEdges(Edge[][] loops)
        {
            if (loops == null)
                return 0;
            int count = 0;
            for (int i = 0; i < loops.Length; ++i)
            {
                if (loops[i] != null)
                    count += loops[i].Length;
            }
            return count;
        }

        /// <summary>
        /// Checks structure only: the same number of loops, and each loop pair non-null, non-empty
        /// and of equal edge count. No geometry is compared.
        /// </summary>
        private static bool BoundaryLoopsCompatible(Edge[][] lowerLoops, Edge[][] upperLoops)
        {
            if (lowerLoops == null || upperLoops == null)
                return false;
            if (lowerLoops.Length != upperLoops.Length)
                return false;
            for (int loop = 0; loop < lowerLoops.Length; ++loop)
            {
                if (lowerLoops[loop] == null || upperLoops[loop] == null)
                    return false;
                if (lowerLoops[loop].Length == 0 || lowerLoops[loop].Length != upperLoops[loop].Length)
                    return false;
            }
            return true;
        }

        /// <summary>
        /// Lifts a 2D parameter curve onto the surface. It first tries surface.Make3dCurve on a
        /// clone and treats any exception as no result. It then falls back to a SurfaceCurve
        /// wrapping the surface and the original pcurve, so it returns null only for null input.
        /// </summary>
        private static ICurve MakePCurveAuthorityCurve(ISurface surface, ICurve2D pcurve)
        {
            if (surface == null || pcurve == null)
                return null;
            ICurve result = null;
            try
            {
                result = surface.Make3dCurve(pcurve.Clone());
            }
            catch
            {
                result = null;
            }
            // When the environment variable holds "1" (case ignored), one console line names the
            // surface type, the pcurve type and the result type, or says that the fallback is
            // used.
            if (string.Equals(Environment.GetEnvironmentVariable("IXVITO_TRACE_PCURVE_AUTHORITY"), "1", StringComparison.OrdinalIgnoreCase))
            {
                Console.WriteLine("[PCurveAuthority] surface=" + surface.GetType().Name + " pcurve=" + pcurve.GetType().Name + " curve=" + (result != null ? result.GetType().Name : "SurfaceCurve fallback"));
            }
            return result ?? new SurfaceCurve(surface, pcurve);
        }

        /// <summary>
        /// Picks a surface for sweeping iCurve along vect. A line gives the plane through its
        /// start, its end and start + vect. An ellipse whose plane normal passes
        /// Precision.SameDirection with vect gives a cylindrical surface. Any other case, including
        /// a tilted ellipse, gives a SurfaceOfLinearExtrusion over the parameter range 0 to 1 with
        /// unit bounds.
        /// </summary>
        static private ISurface ExtrudedSurface(ICurve iCurve, GeoVector vect)
        {
            if (iCurve is Line)
            {
                return new PlaneSurface(new Plane(iCurve.StartPoint, iCurve.EndPoint, iCurve.StartPoint + vect));
            }
            else if (iCurve is Ellipse)
            {
                if (Precision.SameDirection((iCurve as Ellipse).Plane.Normal, vect, false))
                {   // kein schiefer Zylinder
                    Ellipse e = iCurve as Ellipse;
                    return new CylindricalSurface(e.Center, e.MajorAxis, e.MinorAxis, vect.Normalized);
                }
            }
            SurfaceOfLinearExtrusion res = new SurfaceOfLinearExtrusion(iCurve, vect, 0.0, 1.0);
            res.SetBounds(BoundingRect.UnitBoundingRect);
            return res;
        }
        /// <summary>
        /// Combine both solids using union
        /// </summary>
        /// <param name="s1"></param>
        /// <param name="s2"></param>
        /// <returns></returns>
        static public Solid Union(Solid s1, Solid s2)
        {
            return Solid.Unite(s1, s2);
        }
        /// <summary>
        /// Subtract the second solid from the first and return an array of solids, because thir may be more than one piece left
        /// </summary>
        /// <param name="s1"></param>
        /// <param name="s2"></param>
        /// <returns></returns>
        static public Solid[] Difference(Solid s1, Solid s2)
        {
            return Solid.Subtract(s1, s2);
        }
        /// <summary>
        /// Returns null when MakeRuledShellX yields a shell instead of a solid. That happens for
        /// open or non-planar paths.
        /// </summary>
        static public Solid MakeRuledSolid(Path firstPath, Path secondPath, Project project)
        {
            IGeoObject go = MakeRuledShellX(firstPath, secondPath, true, project);
            if (go is Solid)
            {
                return go as Solid;
            }
            return null;
        }
        /// <summary>
        /// Every exception except ThreadAbortException is swallowed and reported as null.
        /// </summary>
        static public IGeoObject MakeRuledShell(Path firstPath, Path secondPath, Project project)
        {
            try
            {
                IGeoObject go = MakeRuledShellX(firstPath, secondPath, false, project);
                if (go != null)
                {
                    return go;
                }
            }
            catch (System.Exception e)
            {
                if (e is System.Threading.ThreadAbortException) throw e;
            }
            return null;
        }
        /// <summary>
        /// Core of the ruled construction. makeSolid asks for planar caps when both paths are
        /// closed and planar; otherwise the side faces come back as a Shell.
        /// </summary>
        [SuppressMessage("Microsoft.Maintainability", "CA1502:AvoidExcessiveComplexity")]
        internal static IGeoObject MakeRuledShellX(Path firstPath, Path secondPath, bool makeSolid, Project project)
        {
            if (firstPath == null || secondPath == null)
            {
                return null;
            }
            // Works on clones, because the following steps flatten, re-set, reverse and permute
            // the paths. If a clone is not a Path, the original is used.
            Path clonedFirstPath = firstPath.Clone() as Path;
            Path clonedSecondPath = secondPath.Clone() as Path;
            if (clonedFirstPath != null)
            {
                firstPath = clonedFirstPath;
            }
            if (clonedSecondPath != null)
            {
                secondPath = clonedSecondPath;
            }
            // A shell between two single-curve paths skips flattening, so each path keeps its one
            // curve as given.
            bool lineToLineKeepsParticularCurveCount = !makeSolid && firstPath.CurveCount == 1 && secondPath.CurveCount == 1;
            if (!lineToLineKeepsParticularCurveCount)
            {
                firstPath.Flatten();
                secondPath.Flatten();
            }
            // When the counts differ and one side has a single curve, that curve is cut into equal
            // parameter pieces. For example, with 3 curves on the other side, d = 1/3 and the
            // pieces are [0,1/3], [1/3,2/3] and [2/3,1]. Two multi-curve paths of different counts
            // give null.
            if (firstPath.CurveCount != secondPath.CurveCount)
            {
                if (firstPath.Count == 1)
                {   // die zweite hat mehrere Kurven
                    double d = 1.0 / secondPath.CurveCount;
                    ICurve[] crvs = new ICurve[secondPath.CurveCount];
                    for (int i = 0; i < secondPath.CurveCount; ++i)
                    {
                        crvs[i] = firstPath.Curves[0].Clone();
                        crvs[i].Trim(i * d, (i + 1) * d);
                    }
                    firstPath.Set(crvs);
                }
                else if (secondPath.CurveCount == 1)
                {   // die erste hat mehrere Kurven
                    double d = 1.0 / firstPath.CurveCount;
                    ICurve[] crvs = new ICurve[firstPath.CurveCount];
                    for (int i = 0; i < firstPath.CurveCount; ++i)
                    {
                        crvs[i] = secondPath.Curves[0].Clone();
                        crvs[i].Trim(i * d, (i + 1) * d);
                    }
                    secondPath.Set(crvs);
                }
                else
                {
                    return null;
                }
            }
            // aufspalten falls im Kreis
            if (firstPath.IsClosed && firstPath.Count == 1)
            {
                firstPath.Set(firstPath.Split(0.5));
            }
            if (secondPath.IsClosed && secondPath.Count == 1)
            {
                secondPath.Set(secondPath.Split(0.5));
            }
            // Flattening is repeated after the splits, under the same single-curve exception as
            // above.
            if (!lineToLineKeepsParticularCurveCount)
            {
                firstPath.Flatten();
                secondPath.Flatten();
            }
            if (makeSolid)
            {
                // For two closed planar paths in a solid, the second plane is first reversed if
                // its normal opposes the first. Both paths are then projected into an auxiliary
                // plane pln2 built from both planes. If the signed areas there differ in sign, for
                // example +5 against -5, the second path is reversed so both run the same way
                // round.
                if (firstPath.IsClosed && secondPath.IsClosed)
                {   // beide geschlossen, beide in parallelen Ebenen, 
                    // alle, vor allem auch die Swept Kurven einheitlich wählen, dass die Wände "nach außen" zeigen.
                    if (firstPath.GetPlanarState() == PlanarState.Planar && secondPath.GetPlanarState() == PlanarState.Planar)
                    {
                        Plane pln = firstPath.GetPlane();
                        Plane pln1 = secondPath.GetPlane();
                        if (pln.Normal * pln1.Normal < 0.0)
                        {
                            pln1.Reverse();
                        }
                        Plane pln2 = new Plane(new GeoPoint(pln.Location, pln1.Location), new GeoVector(pln.Normal, pln1.Normal));
                        double a = Border.FromOrientedList((firstPath.GetProjectedCurve(pln2) as Path2D).SubCurves, true).Area;
                        double a1 = Border.FromOrientedList((secondPath.GetProjectedCurve(pln2) as Path2D).SubCurves, true).Area;
                        if (Math.Sign(a) != Math.Sign(a1))
                        {
                            (secondPath as ICurve).Reverse();
                        }
                    }
                }
            }
            // For closed paths, finds the cyclic offset i that minimises the summed start-point
            // distances between first curve j and second curve (i + j) mod n. For n = 3 and i = 1
            // the pairs are (0,1), (1,2) and (2,0). The second path is then rotated by that offset
            // so matching curves face each other.
            if (firstPath.IsClosed && secondPath.IsClosed)
            {
                double dist = double.MaxValue;
                int nbr = -1;
                for (int i = 0; i < firstPath.CurveCount; ++i)
                {
                    double d = 0.0;
                    for (int j = 0; j < firstPath.CurveCount; ++j)
                    {
                        int ind = i + j;
                        if (ind >= firstPath.CurveCount)
                            ind -= firstPath.CurveCount;
                        d += firstPath.Curves[j].StartPoint | secondPath.Curves[ind].StartPoint;
                    }
                    if (d < dist)
                    {
                        dist = d;
                        nbr = i;
                    }
                }
                secondPath.CyclicalPermutation(nbr);
            }

            // Holds n + 1 connecting lines. Edge i joins the start points of curve i on both
            // paths. The last joins their end points, or for closed paths is edges[0] itself, so
            // the ring of side faces closes on a shared edge.
            Edge[] edges = new Edge[firstPath.CurveCount + 1];

            // die Begrenzungen (2x firstPath.CurveCount + 2) 
            for (int i = 0; i < firstPath.CurveCount; ++i)
            {
                Line l = Line.Construct();
                l.SetTwoPoints(firstPath.Curve(i).StartPoint, secondPath.Curve(i).StartPoint);
                edges[i] = new Edge(null, l);
            }
            if (firstPath.IsClosed && secondPath.IsClosed)
            {   // und die letzte die erste, wenn beide geschlossen
                edges[edges.Length - 1] = edges[0];
            }
            else
            {
                Line l = Line.Construct();
                l.SetTwoPoints(firstPath.Curve(firstPath.CurveCount - 1).EndPoint, secondPath.Curve(firstPath.CurveCount - 1).EndPoint);
                edges[edges.Length - 1] = new Edge(null, l);
            }
            Shell shell = Shell.Construct();
            List<Face> seq = new List<Face>(firstPath.CurveCount);
            List<Edge> firstEdges = new List<Edge>();
            List<Edge> secondEdges = new List<Edge>();
            // Each curve pair becomes one ruled face bounded by four edges: connector i + 1, the
            // second-path curve, connector i and the first-path curve.
            for (int i = 0; i < firstPath.CurveCount; ++i)
            {
                ICurve first = firstPath.Curves[i].Clone();
                ICurve second = secondPath.Curves[i].Clone();

                ISurface surface = MakeRuledSurface(first, second);
                Face face = Face.Construct();
                face.Surface = surface;
                Edge ee = new Edge(null, secondPath.Curves[i].Clone());
                Edge ef = new Edge(null, firstPath.Curves[i].Clone());
                secondEdges.Add(ee);
                firstEdges.Add(ef);
                ICurve2D[] sur = new ICurve2D[4];
                // The second curve's projection is taken first. Its extent is the reference box
                // that the other three pcurves are shifted into for periodic surfaces.
                sur[1] = surface.GetProjectedCurve(ee.Curve3D, 0.0);
                BoundingRect extent = sur[1].GetExtent();  // eigener Umkreis muss sein, sonst passt Klasse PeriodicSurface nicht
                sur[0] = surface.GetProjectedCurve(edges[i + 1].Curve3D, 0.0);
                SurfaceHelper.AdjustPeriodic(surface, extent, sur[0]); // sorgt auch für einheitlichen Umlaufsinn
                sur[2] = surface.GetProjectedCurve(edges[i].Curve3D, 0.0);
                SurfaceHelper.AdjustPeriodic(surface, extent, sur[2]);
                sur[3] = surface.GetProjectedCurve(ef.Curve3D, 0.0);
                SurfaceHelper.AdjustPeriodic(surface, extent, sur[3]);
                // After these two reversals the pcurves form one closed chain. It runs along the
                // first curve, up connector i + 1, back along the second curve, and down connector
                // i.
                sur[1].Reverse();
                sur[2].Reverse();
                // A negative signed area means the chain runs clockwise in (u,v). The surface
                // orientation is flipped, and every pcurve is mapped through the returned 2D
                // transform, which makes the loop counterclockwise.
                if (Border.SignedArea(sur) < 0.0)
                {   // entgegengerichtet, umdrehen
                    ModOp2D rev = surface.ReverseOrientation();
                    for (int j = 0; j < sur.Length; ++j)
                    {
                        sur[j] = sur[j].GetModified(rev);
                    }
                }
                // Pcurves that were reversed for the chain are stored re-reversed with the flag
                // false, so each pcurve follows its 3D curve's direction. A connector gets face i
                // here as its forward side and the next face as its backward side.
                edges[i + 1].SetFace(face, sur[0], true);
                ee.SetFace(face, sur[1].CloneReverse(true), false);
                edges[i].SetFace(face, sur[2].CloneReverse(true), false);
                ef.SetFace(face, sur[3], true);
                face.Set(surface, new Edge[] { edges[i + 1], ee, edges[i], ef }, null, false, true);
                seq.Add(face);
            }
            // Caps are added only for a solid from two closed, planar paths. Each path's curve
            // edges get the cap face as their second face, with pcurves projected into that path's
            // plane. AssertOutwardOrientation then fixes the orientation of the whole shell.
            if (makeSolid && firstPath.IsClosed && secondPath.IsClosed)
            {
                if (firstPath.GetPlanarState() == PlanarState.Planar && secondPath.GetPlanarState() == PlanarState.Planar)
                {   // Deckelflächen dazu
                    Plane pln1 = secondPath.GetPlane();
                    PlaneSurface ps = new PlaneSurface(pln1);
                    Face fc = Face.Construct();
                    for (int i = 0; i < secondEdges.Count; ++i)
                    {
                        secondEdges[i].SetSecondary(fc, secondEdges[i].Curve3D.GetProjectedCurve(pln1), true);
                    }
                    fc.Set(ps, secondEdges.ToArray(), null, false, true);
                    Plane pln2 = firstPath.GetPlane();
                    PlaneSurface ps2 = new PlaneSurface(pln2);
                    Face fc2 = Face.Construct();
                    for (int i = 0; i < firstEdges.Count; ++i)
                    {
                        firstEdges[i].SetSecondary(fc2, firstEdges[i].Curve3D.GetProjectedCurve(pln2), true);
                    }
                    fc2.Set(ps2, firstEdges.ToArray(), null, false, true);
                    seq.Add(fc);
                    seq.Add(fc2);
                    shell.SetFaces(seq.ToArray());
                    shell.AssertOutwardOrientation();
                    Solid res = Solid.Construct();
                    res.SetShell(shell);
                    if (project != null)
                    {
                        project.SetDefaults(res);
                    }
                    return res;
                }
            }
            // es entsteht kein Solid
            shell.SetFaces(seq.ToArray());
            if (project != null)
            {
                project.SetDefaults(shell);
            }
            return shell;
        }
        /// <summary>
        /// Make a solid from a set of sequential profiles,
        /// the sequence of the profiles is given by the order in the list
        /// </summary>
        /// <param name="sectionPaths"></param>
        /// <returns></returns>
        static public Solid MakeLoftSolid(IList<Path> sectionPaths, Project project)
        {
            return MakeLoft(sectionPaths, null, true, project) as Solid;
        }
        static public IGeoObject MakeLoftShell(IList<Path> sectionPaths, Project project)
        {
            return MakeLoft(sectionPaths, null, false, project);
        }
        static public Solid MakePathLoftSolid(IList<Path> sectionPaths, Path guidePath, Project project)
        {
            return MakeLoft(sectionPaths, guidePath, true, project) as Solid;
        }
        static public IGeoObject MakePathLoftShell(IList<Path> sectionPaths, Path guidePath, Project project)
        {
            return MakeLoft(sectionPaths, guidePath, false, project);
        }

        /// <summary>
        /// Shared loft driver. Sections are prepared and aligned first. A plain two-section closed
        /// solid may take the exact ruled route; otherwise one NURBS patch is built per pair of
        /// patch breaks. Patches are then stitched, and for a solid capped, oriented and validated.
        /// </summary>
        private static IGeoObject MakeLoft(IList<Path> sectionPaths, Path guidePath, bool makeSolid, Project project)
        {
            List<LoftSection> sections;
            bool closed;
            double scale;
            if (!TryPrepareLoftSections(sectionPaths, makeSolid, out sections, out closed, out scale))
            {
                return null;
            }

            Solid exactLoft;
            // The exact analytic route is tried only without a guide, for a closed solid with
            // exactly two sections. If it declines, the general patch route below runs.
            if (guidePath == null && makeSolid && closed && sections.Count == 2 &&
                TryMakeExactAnalyticTwoSectionLoft(sections, out exactLoft))
            {
                if (project != null)
                {
                    project.SetDefaults(exactLoft);
                }
                return exactLoft;
            }

            LoftGuide guide = null;
            if (guidePath != null && !TryPrepareLoftGuide(sections, guidePath, out guide))
            {
                return null;
            }

            // With a guide, section parameters are the guide stations normalised to 0 to 1;
            // otherwise GetLoftSectionParameters derives them from the sections and scale.
            double[] sectionParameters = guide != null ? guide.SectionParameters : GetLoftSectionParameters(sections, scale);
            if (sectionParameters == null)
            {
                return null;
            }

            // n patch breaks give n - 1 patches along the profile, so fewer than two breaks leave
            // nothing to build.
            List<double> patchBreaks = GetLoftPatchBreaks(sections, closed);
            if (patchBreaks.Count < 2)
            {
                return null;
            }

            List<Face> patchFaces = new List<Face>(patchBreaks.Count - 1);
            try
            {
                for (int patch = 0; patch + 1 < patchBreaks.Count; ++patch)
                {
                    NurbsSurface surface = MakeLoftPatchSurface(sections, sectionParameters, patchBreaks[patch], patchBreaks[patch + 1], guide);
                    if (surface == null)
                    {
                        return null;
                    }
                    double umin;
                    double umax;
                    double vmin;
                    double vmax;
                    surface.GetNaturalBounds(out umin, out umax, out vmin, out vmax);

                    // Each patch face spans the surface's natural parameter rectangle and must
                    // have exactly four outline edges. Later steps read edges 0 and 2 as the first
                    // and last profile boundaries and edges 1 and 3 as the sides shared with
                    // neighbouring patches.
                    Face face = Face.MakeFace(surface, new SimpleShape(Border.MakeRectangle(umin, umax, vmin, vmax)));
                    if (face == null || face.OutlineEdges == null || face.OutlineEdges.Length != 4)
                    {
                        return null;
                    }
                    if (guide == null)
                    {
                        GeoPoint[][] lowerPoles;
                        double[] lowerWeights;
                        // Without a guide, and when an analytic profile basis exists for this
                        // break range, both profile edges of the patch are passed to
                        // PreserveAnalyticLoftBoundary with the matching end section.
                        if (TryMakeAnalyticLoftProfileBasis(sections, patchBreaks[patch], patchBreaks[patch + 1], out lowerPoles, out lowerWeights))
                        {
                            PreserveAnalyticLoftBoundary(face.OutlineEdges[0], sections[0], patchBreaks[patch], patchBreaks[patch + 1]);
                            PreserveAnalyticLoftBoundary(face.OutlineEdges[2], sections[sections.Count - 1], patchBreaks[patch], patchBreaks[patch + 1]);
                        }
                    }
                    patchFaces.Add(face);
                }
            }
            catch (Exception e)
            {
                if (e is System.Threading.ThreadAbortException)
                {
                    throw;
                }
                return null;
            }

            // The stitching tolerance grows with model size. For scale 1000, scale * 1e-8 is 1e-5,
            // which is used whenever it exceeds eps * 100.
            double tolerance = Math.Max(Precision.eps * 100.0, scale * 1e-8);
            bool patchConnections = true;
            for (int patch = 0; patch + 1 < patchFaces.Count; ++patch)
            {
                // Preserve the explicit profile edges on both sides of each patch.
                // Inner boundaries are shared with the neighboring patch; the two
                // final profiles are connected by the periodic wrap connection below.
                patchConnections &= ConnectLoftPatchEdges(patchFaces[patch], 1, patchFaces[patch + 1], 3, tolerance);
            }
            // For closed profiles, the last patch's side edge 1 is joined to the first patch's
            // side edge 3, which closes the ring.
            if (closed && patchFaces.Count > 1)
            {
                patchConnections &= ConnectLoftPatchEdges(patchFaces[patchFaces.Count - 1], 1, patchFaces[0], 3, tolerance);
            }
            // If any explicit side pairing fails, a general tolerance-based connection of all
            // patch faces is run instead.
            if (!patchConnections)
            {
                Shell.ConnectFaces(patchFaces.ToArray(), tolerance, 0.0);
            }

            if (!makeSolid)
            {
                Shell shell = Shell.Construct();
                shell.SetFaces(patchFaces.ToArray());
                if (project != null)
                {
                    project.SetDefaults(shell);
                }
                return shell;
            }

            // A solid needs closed profiles to bound a volume, so an open loft yields null here.
            if (!closed)
            {
                return null;
            }

            // Edge 0 of every patch lies on the first profile and edge 2 on the last. In patch
            // order they form the boundary loops of the lower and upper caps.
            Edge[] lowerBoundary = new Edge[patchFaces.Count];
            Edge[] upperBoundary = new Edge[patchFaces.Count];
            for (int patch = 0; patch < patchFaces.Count; ++patch)
            {
                Edge[] patchEdges = patchFaces[patch].OutlineEdges;
                lowerBoundary[patch] = patchEdges[0];
                upperBoundary[patch] = patchEdges[2];
            }

            Plane lowerPlane = sections[0].Path.GetPlane();
            Plane upperPlane = sections[sections.Count - 1].Path.GetPlane();
            // Both cap planes are flipped, where needed, so their normals point away from the
            // other sections before the caps are built.
            OrientLoftCapPlaneAwayFromInterior(ref lowerPlane, sections, 0, tolerance);
            OrientLoftCapPlaneAwayFromInterior(ref upperPlane, sections, sections.Count - 1, tolerance);

            Face lower = MakeLoftCap(lowerBoundary, lowerPlane, tolerance);
            Face upper = MakeLoftCap(upperBoundary, upperPlane, tolerance);
            if (lower == null || upper == null)
            {
                return null;
            }

            List<Face> shellFaces = new List<Face>(patchFaces.Count + 2);
            shellFaces.AddRange(patchFaces);
            shellFaces.Add(lower);
            shellFaces.Add(upper);

            Shell solidShell = Shell.Construct();
            solidShell.SetFaces(shellFaces.ToArray());
            // If the shell still has open edges, the faces are connected once more by tolerance
            // and set again. Edges still open after that mean failure.
            if (solidShell.OpenEdges.Length != 0)
            {
                Shell.ConnectFaces(shellFaces.ToArray(), tolerance, 0.0);
                solidShell.SetFaces(shellFaces.ToArray());
            }
            if (solidShell.OpenEdges.Length != 0)
            {
                return null;
            }
            // The consistency check and orientation step may throw; any exception is treated as
            // failure.
            try
            {
                if (!solidShell.CheckConsistency())
                {
                    return null;
                }
                if (!OrientLoftSolidShell(solidShell, lower, upper, sections, tolerance))
                {
                    return null;
                }
            }
            catch
            {
                return null;
            }

            Solid solid = Solid.MakeSolid(solidShell);
            if (solid == null)
            {
                return null;
            }
            if (project != null)
            {
                project.SetDefaults(solid);
            }
            return solid;
        }

        /// <summary>
        /// Builds the loft as an exact ruled solid when both sections have the same number n &gt;=
        /// 2 of curves. The section plane normals must pass Precision.SameDirection, and every
        /// curve must be a line or a circular arc. The result must pass strict validation at 1e-6;
        /// otherwise it returns false and the general route runs.
        /// </summary>
        private static bool TryMakeExactAnalyticTwoSectionLoft(IList<LoftSection> sections, out Solid result)
        {
            result = null;
            Path lower = sections[0].Path;
            Path upper = sections[1].Path;
            int n = lower.CurveCount;
            if (n < 2 || upper.CurveCount != n || !Precision.SameDirection(lower.GetPlane().Normal, upper.GetPlane().Normal, false))
            {
                return false;
            }
            for (int sec = 0; sec < 2; ++sec)
            {
                // The alignment shift must fall on a curve boundary. For n = 4, a Shift of 0.25
                // gives 1.0 and passes, while 0.3 gives 1.2 and declines.
                double shift = sections[sec].Shift * n;
                if (Math.Abs(shift - Math.Round(shift)) > 1e-9)
                {
                    return false;
                }
                foreach (ICurve c in sections[sec].Path.Curves)
                {
                    Ellipse e = c as Ellipse;
                    if (!(c is Line) && (e == null || !e.IsCircle))
                    {
                        return false;
                    }
                }
            }
            ICurve[][] newSections = new ICurve[2][] { new ICurve[n], new ICurve[n] };
            for (int i = 0; i < n; ++i)
            {
                ICurve[] pair = new ICurve[2];
                for (int sec = 0; sec < 2; ++sec)
                {
                    // Curves are re-ordered by sampling the middle of slot i. For n = 4, Shift
                    // 0.25 and no reversal, i = 0 gives u = 0.125, su = 0.375 and curve 1. With
                    // reversal, i = 1 gives su = -0.125, which wraps to 0.875 and picks curve 3;
                    // that curve is then reversed.
                    double u = (i + 0.5) / n;
                    double su = sections[sec].Reverse ? sections[sec].Shift - u : sections[sec].Shift + u;
                    su -= Math.Floor(su);
                    pair[sec] = sections[sec].Path.Curves[Math.Min(n - 1, (int)(su * n))];
                    newSections[sec][i] = pair[sec].Clone();
                    if (sections[sec].Reverse) newSections[sec][i].Reverse();
                }
                // Paired curves must both be lines or both be arcs. Paired arcs must have equal
                // absolute sweep within 1e-9, or the ruled faces would not match.
                if ((pair[0] is Line) != (pair[1] is Line)) return false;
                Ellipse e0 = pair[0] as Ellipse;
                if (e0 != null)
                {
                    Ellipse e1 = pair[1] as Ellipse;
                    if (e1 != null && Math.Abs(Math.Abs(e0.SweepParameter) - Math.Abs(e1.SweepParameter)) > 1e-9)
                    {
                        return false;
                    }
                }
            }
            try
            {
                Solid candidate = MakeRuledSolid(Path.FromSegments(newSections[0], true), Path.FromSegments(newSections[1], true), null);
                string reason;
                if (candidate == null || !BRepDiagnostics.ValidateSolidStrict(candidate, 1e-6, out reason)) return false;
                result = candidate;
                return true;
            }
            catch (Exception e)
            {
                if (e is System.Threading.ThreadAbortException)
                {
                    throw;
                }
                return false;
            }
        }

        /// <summary>
        /// Finds the other section whose reference point lies farthest from the cap section's
        /// reference along the plane normal. If that point is on the positive side beyond the
        /// tolerance, the plane is reversed. For example, a cap at z = 0 with the farthest section
        /// at z = 10 and normal +z is flipped to -z. Near-zero distances leave the plane unchanged.
        /// </summary>
        private static void OrientLoftCapPlaneAwayFromInterior(ref Plane plane, IList<LoftSection> sections, int capSectionIndex, double tolerance)
        {
            if (sections == null || capSectionIndex < 0 || capSectionIndex >= sections.Count)
            {
                return;
            }
            GeoPoint capReference = LoftSectionReferencePoint(sections[capSectionIndex]);
            double bestSignedDistance = 0.0;
            for (int i = 0; i < sections.Count; ++i)
            {
                if (i == capSectionIndex)
                {
                    continue;
                }
                GeoPoint otherReference = LoftSectionReferencePoint(sections[i]);
                double signedDistance = (otherReference - capReference) * plane.Normal;
                if (Math.Abs(signedDistance) > Math.Abs(bestSignedDistance))
                {
                    bestSignedDistance = signedDistance;
                }
            }
            double orientationTolerance = Math.Max(tolerance * 10.0, Precision.eps * 1000.0);
            if (bestSignedDistance > orientationTolerance)
            {
                plane.Reverse();
            }
        }

        /// <summary>
        /// Orients the closed loft shell using the lower cap as a known face. If no section lies
        /// clearly off the lower cap, orientation falls back to the generic
        /// AssertOutwardOrientation and succeeds. Otherwise orientation is propagated from the
        /// lower cap, and both caps must then test as pointing away from the interior before a
        /// final consistency check.
        /// </summary>
        private static bool OrientLoftSolidShell(Shell shell, Face lowerCap, Face upperCap, IList<LoftSection> sections, double tolerance)
        {
            if (shell == null || lowerCap == null || upperCap == null || lowerCap.Surface == null || upperCap.Surface == null ||
                lowerCap.Area == null || upperCap.Area == null || sections == null || sections.Count < 2)
            {
                return false;
            }

            try
            {
                bool lowerClassified;
                if (!OrientLoftCapAwayFromInterior(lowerCap, sections, 0, tolerance, out lowerClassified))
                {
                    return false;
                }

                if (!lowerClassified)
                {
                    shell.AssertOutwardOrientation();
                    return true;
                }

                if (!shell.AssertOutwardOrientationFromKnownFace(lowerCap, null))
                {
                    return false;
                }
                if (!LoftCapPointsAwayFromInterior(lowerCap, sections, 0, tolerance) ||
                    !LoftCapPointsAwayFromInterior(upperCap, sections, sections.Count - 1, tolerance))
                {
                    return false;
                }

                return shell.CheckConsistency();
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Takes an inner point of the cap and its outward normal, flipped when the face is not
        /// OrientedOutward. It returns true only if the farthest other section lies on the negative
        /// side beyond the tolerance. A cap level with all other sections therefore returns false.
        /// </summary>
        private static bool LoftCapPointsAwayFromInterior(Face cap, IList<LoftSection> sections, int capSectionIndex, double tolerance)
        {
            if (cap == null || cap.Surface == null || cap.Area == null || sections == null ||
                capSectionIndex < 0 || capSectionIndex >= sections.Count)
            {
                return false;
            }

            try
            {
                GeoPoint2D uv = cap.Area.GetSomeInnerPoint();
                GeoPoint p = cap.Surface.PointAt(uv);
                GeoVector normal = cap.Surface.GetNormal(uv);
                if (!cap.OrientedOutward)
                {
                    normal = -normal;
                }
                if (normal.IsNullVector())
                {
                    return false;
                }
                normal.Norm();

                double bestSignedDistance = 0.0;
                for (int i = 0; i < sections.Count; ++i)
                {
                    if (i == capSectionIndex)
                    {
                        continue;
                    }
                    GeoPoint otherReference = LoftSectionReferencePoint(sections[i]);
                    double signedDistance = (otherReference - p) * normal;
                    if (Math.Abs(signedDistance) > Math.Abs(bestSignedDistance))
                    {
                        bestSignedDistance = signedDistance;
                    }
                }

                double orientationTolerance = Math.Max(tolerance * 10.0, Precision.eps * 1000.0);
                return bestSignedDistance < -orientationTolerance;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Uses the same farthest-section measure as LoftCapPointsAwayFromInterior. When all
        /// sections lie within the tolerance of the cap, it returns true with classified false and
        /// changes nothing. Otherwise it sets classified and reverses the cap if the interior lies
        /// on its normal side. False is returned only for bad input, a null normal or an exception.
        /// </summary>
        private static bool OrientLoftCapAwayFromInterior(Face cap, IList<LoftSection> sections, int capSectionIndex, double tolerance, out bool classified)
        {
            classified = false;
            if (cap == null || cap.Surface == null || cap.Area == null || sections == null ||
                capSectionIndex < 0 || capSectionIndex >= sections.Count)
            {
                return false;
            }

            try
            {
                GeoPoint2D uv = cap.Area.GetSomeInnerPoint();
                GeoPoint p = cap.Surface.PointAt(uv);
                GeoVector normal = cap.Surface.GetNormal(uv);
                if (!cap.OrientedOutward)
                {
                    normal = -normal;
                }
                if (normal.IsNullVector())
                {
                    return false;
                }
                normal.Norm();

                double bestSignedDistance = 0.0;
                for (int i = 0; i < sections.Count; ++i)
                {
                    if (i == capSectionIndex)
                    {
                        continue;
                    }
                    GeoPoint otherReference = LoftSectionReferencePoint(sections[i]);
                    double signedDistance = (otherReference - p) * normal;
                    if (Math.Abs(signedDistance) > Math.Abs(bestSignedDistance))
                    {
                        bestSignedDistance = signedDistance;
                    }
                }

                double orientationTolerance = Math.Max(tolerance * 10.0, Precision.eps * 1000.0);
                if (Math.Abs(bestSignedDistance) <= orientationTolerance)
                {
                    return true;
                }
                classified = true;
                if (bestSignedDistance > 0.0)
                {
                    cap.ReverseOrientation();
                }
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Clones and flattens every path, ignoring flatten exceptions. Each section must be
        /// non-empty, and all must share the first section's closedness. A solid needs planar
        /// closed sections; a shell also accepts under-determined planarity. scale is the largest
        /// extent size, but never below 1. Each section is then aligned to its predecessor, and
        /// consecutive coinciding sections reject the loft.
        /// </summary>
        private static bool TryPrepareLoftSections(IList<Path> sectionPaths, bool makeSolid, out List<LoftSection> sections, out bool closed, out double scale)
        {
            sections = new List<LoftSection>();
            closed = false;
            scale = 1.0;
            if (sectionPaths == null || sectionPaths.Count < 2)
            {
                return false;
            }

            for (int i = 0; i < sectionPaths.Count; ++i)
            {
                Path section = sectionPaths[i]?.Clone() as Path;
                if (section == null || section.CurveCount == 0)
                {
                    return false;
                }
                try
                {
                    section.Flatten();
                }
                catch
                {
                }
                if (section.CurveCount == 0)
                {
                    return false;
                }
                if (i == 0)
                {
                    closed = section.IsClosed;
                }
                else if (section.IsClosed != closed)
                {
                    return false;
                }
                PlanarState state = section.GetPlanarState();
                if (makeSolid && (state != PlanarState.Planar || !section.IsClosed))
                {
                    return false;
                }
                if (!makeSolid && state != PlanarState.Planar && state != PlanarState.UnderDetermined)
                {
                    return false;
                }
                BoundingCube ext = section.GetExtent(0.0);
                if (!ext.IsEmpty)
                {
                    scale = Math.Max(scale, ext.Size);
                }
                sections.Add(new LoftSection { Path = section, Reverse = false, Shift = 0.0 });
            }

            for (int i = 1; i < sections.Count; ++i)
            {
                AlignLoftSection(sections[i - 1], sections[i]);
                if (LoftSectionsCoincide(sections[i - 1], sections[i], scale))
                {
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// The guide must be open, non-singular and non-empty. Its stations must strictly increase
        /// along the section order; strictly decreasing stations reverse the guide and are
        /// recomputed. The station span must exceed max(eps * 10, 1e-9). Stations are normalised,
        /// so 0.2, 0.5 and 0.8 become 0, 0.5 and 1.
        /// </summary>
        private static bool TryPrepareLoftGuide(List<LoftSection> sections, Path sourceGuide, out LoftGuide guide)
        {
            guide = null;
            Path guidePath = sourceGuide?.Clone() as Path;
            if (guidePath == null || guidePath.CurveCount == 0 || guidePath.IsClosed || guidePath.IsSingular)
            {
                return false;
            }

            double[] stations;
            if (!TryGetLoftGuideStations(sections, guidePath, out stations))
            {
                return false;
            }
            bool increasing = LoftGuideStationsAreMonotone(stations, true);
            bool decreasing = LoftGuideStationsAreMonotone(stations, false);
            if (!increasing && decreasing)
            {
                (guidePath as ICurve).Reverse();
                if (!TryGetLoftGuideStations(sections, guidePath, out stations) || !LoftGuideStationsAreMonotone(stations, true))
                {
                    return false;
                }
            }
            else if (!increasing)
            {
                return false;
            }

            double startParameter = stations[0];
            double endParameter = stations[stations.Length - 1];
            if (endParameter - startParameter <= Math.Max(Precision.eps * 10.0, 1e-9))
            {
                return false;
            }

            double[] sectionParameters = new double[stations.Length];
            for (int i = 0; i < stations.Length; ++i)
            {
                sectionParameters[i] = (stations[i] - startParameter) / (endParameter - startParameter);
            }

            GeneralSweptCurve frame;
            try
            {
                ICurve profile0 = sections[0].Path.Curve(0)?.Clone();
                if (profile0 == null)
                {
                    return false;
                }
                // The sweep frame uses the first curve of the first section as its profile, with a
                // null vector as the third argument.
                frame = new GeneralSweptCurve(profile0, guidePath, GeoVector.NullVector);
                // Touch both endpoints at construction time, so that an invalid guide
                // declines the whole loft.
                frame.GetSweepTransformation(startParameter);
                frame.GetSweepTransformation(endParameter);
            }
            catch
            {
                return false;
            }

            guide = new LoftGuide
            {
                Path = guidePath,
                Frame = frame,
                StartParameter = startParameter,
                EndParameter = endParameter,
                SectionParameters = sectionParameters
            };
            return true;
        }

        /// <summary>
        /// Places each section on the guide's 0 to 1 parameter range. For a planar section it
        /// intersects the guide with the section plane, keeps crossings within tolerance of that
        /// range, clamps them, and picks the one closest to the section's reference point. With no
        /// usable crossing it uses PositionOf(reference), clamped. A non-finite result fails.
        /// </summary>
        private static bool TryGetLoftGuideStations(List<LoftSection> sections, Path guide, out double[] stations)
        {
            stations = new double[sections.Count];
            double tolerance = Math.Max(Precision.eps * 100.0, 1e-8);
            for (int i = 0; i < sections.Count; ++i)
            {
                LoftSection section = sections[i];
                GeoPoint reference = LoftSectionReferencePoint(section);
                double station = double.NaN;
                double bestDistance = double.MaxValue;
                if (section.Path.GetPlanarState() == PlanarState.Planar)
                {
                    try
                    {
                        double[] crossings = (guide as ICurve).GetPlaneIntersection(section.Path.GetPlane());
                        if (crossings != null)
                        {
                            for (int j = 0; j < crossings.Length; ++j)
                            {
                                double parameter = crossings[j];
                                if (parameter < -tolerance || parameter > 1.0 + tolerance)
                                {
                                    continue;
                                }
                                parameter = Math.Max(0.0, Math.Min(1.0, parameter));
                                double distance = guide.PointAt(parameter) | reference;
                                if (distance < bestDistance)
                                {
                                    bestDistance = distance;
                                    station = parameter;
                                }
                            }
                        }
                    }
                    catch
                    {
                    }
                }
                if (double.IsNaN(station))
                {
                    try
                    {
                        station = guide.PositionOf(reference);
                        station = Math.Max(0.0, Math.Min(1.0, station));
                    }
                    catch
                    {
                        return false;
                    }
                }
                if (double.IsNaN(station) || double.IsInfinity(station))
                {
                    return false;
                }
                stations[i] = station;
            }
            return true;
        }

        /// <summary>
        /// Averages 32 points taken at the middle of equal parameter intervals, (i + 0.5) / 32,
        /// through section.PointAt, giving a reference point for the whole section.
        /// </summary>
        private static GeoPoint LoftSectionReferencePoint(LoftSection section)
        {
            double x = 0.0;
            double y = 0.0;
            double z = 0.0;
            const int samples = 32;
            for (int i = 0; i < samples; ++i)
            {
                GeoPoint p = section.PointAt((i + 0.5) / samples);
                x += p.x;
                y += p.y;
                z += p.z;
            }
            return new GeoPoint(x / samples, y / samples, z / samples);
        }

        /// <summary>
        /// Tests strict monotonicity with a 1e-8 margin, so equal neighbours such as 0.1 and 0.1
        /// fail in both directions. Fewer than two stations also fail.
        /// </summary>
        private static bool LoftGuideStationsAreMonotone(double[] stations, bool increasing)
        {
            if (stations == null || stations.Length < 2)
            {
                return false;
            }
            for (int i = 1; i < stations.Length; ++i)
            {
                double delta = stations[i] - stations[i - 1];
                if (increasing ? delta <= 1e-8 : delta >= -1e-8)
                {
                    return false;
                }
            }
            return true;
        }

    }
}
