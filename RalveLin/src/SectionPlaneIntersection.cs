/*
 * Derives section geometry where a plane cuts the model, in two forms. Create2DBlock gathers the
 * raw intersection curves of solids, shells, faces and nested blocks through Collect, flattens
 * them into the plane's 2D coordinates and packs them into one block placed at an insertion point.
 * CreateLiveCaps walks solids, closed shells, blocks and decomposed block references. AddLiveCaps
 * then turns each object's curves into planar cap faces: it projects them, merges them with
 * Reduce2D, drops curves that lie on no loop through KeepClosedSectionBoundaries, and builds faces
 * from the resulting shapes. Two torus helpers react to planes at exact positions relative to a
 * torus: IsZeroAreaTorusContact makes the object be skipped, and TrySplitTouchingTorusRegions
 * splits its curves into two groups that are capped separately. Section plane objects are skipped
 * at every level, and exceptions are swallowed per object, so one failing object yields nothing
 * but the others are still processed.
 */
using RalveLin.Attribute;
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Shapes;

namespace RalveLin;

internal static class SectionPlaneIntersection
{
    /// <summary>
    /// One shared colour definition, assigned to every cap face that AddLiveCaps creates.
    /// </summary>
    private static readonly ColorDef LiveCapColor = new("SectionPlaneCap", System.Drawing.Color.FromArgb(255, 255, 128, 0));

    /// <summary>
    /// Recursively appends the 3D curves where the plane cuts solids, shells and faces, descending
    /// into blocks; any other object kind adds nothing. The cheap bounding-cube test runs first, so
    /// the costly intersection is done only when the object's box reaches the plane. Each recursive
    /// call has its own try, so an exception in one block child loses only that child's curves.
    /// </summary>
    internal static void Collect(IGeoObject? geoObject, PlaneSurface planeSurface, GeoObjectList result)
    {
        if (geoObject == null || result == null || SectionPlaneManager.IsSectionPlane(geoObject))
            return;

        try
        {
            if (geoObject is Solid solid)
            {
                if (solid.GetBoundingCube().Interferes(planeSurface.Plane))
                    AddCurves(solid.GetPlaneIntersection(planeSurface), result);
                return;
            }
            if (geoObject is Shell shell)
            {
                if (shell.GetBoundingCube().Interferes(planeSurface.Plane))
                    AddCurves(shell.GetPlaneIntersection(planeSurface), result);
                return;
            }
            if (geoObject is Face face)
            {
                if (face.GetBoundingCube().Interferes(planeSurface.Plane))
                    AddCurves(face.GetPlaneIntersection(planeSurface), result);
                return;
            }
            if (geoObject is Block block)
            {
                for (int i = 0; i < block.Count; i++)
                    Collect(block.Item(i), planeSurface, result);
            }
        }
        catch (System.Exception)
        {
        }
    }
    internal static Block? Create2DBlock(Model model, Block sectionPlane, GeoPoint insertionPoint, System.Action<int>? progress = null)
    {
        // Returns null when there is no model or the block yields no plane; the two extra values
        // that TryGetPlane returns are discarded.
        if (model == null || !SectionPlaneManager.TryGetPlane(sectionPlane, out Plane plane, out double _, out double _))
            return null;

        PlaneSurface planeSurface = new PlaneSurface(plane);
        GeoObjectList sourceResult = new GeoObjectList();
        // Clamped to at least 1 so the progress division below never divides by zero. Collection
        // reports 0 to 80 percent: with 3 model objects the calls report 26, 53 and 80.
        int sourceCount = System.Math.Max(1, model.Count);
        for (int i = 0; i < model.Count; i++)
        {
            Collect(model[i], planeSurface, sourceResult);
            progress?.Invoke(System.Math.Min(80, (i + 1) * 80 / sourceCount));
        }
        if (sourceResult.Count == 0) return null;

        Block section = Block.Construct();
        section.Name = "断面2D";
        // The insertion point's z is dropped, so the block always lies at z = 0. An insertion
        // point of (10, 5, 7) gives an origin of (10, 5, 0), and every projected curve is shifted
        // by (10, 5, 0).
        GeoPoint targetOrigin = new GeoPoint(insertionPoint.x, insertionPoint.y, 0.0);
        GeoVector localOriginOffset = targetOrigin - GeoPoint.Origin;

        for (int i = 0; i < sourceResult.Count; i++)
        {
            if (!(((object)sourceResult[i]) is ICurve sourceCurve))
                continue;

            try
            {
                // GetProjectedCurve expresses the 3D curve in the section plane's own 2D
                // coordinates. MakeGeoObject on the XY plane turns that back into a flat 3D object
                // in world XY, which the translation below then moves to the insertion point.
                ICurve2D? projected = sourceCurve.GetProjectedCurve(plane);
                IGeoObject? curve2D = projected?.MakeGeoObject(Plane.XYPlane);
                if (curve2D == null)
                    continue;
                curve2D.Modify(ModOp.Translate(localOriginOffset));
                curve2D.CopyAttributes(sectionPlane);
                curve2D.UserData.CloneFrom(null); // the plane's layer and colour, not its section plane data
                section.Add(curve2D);
            }
            catch (System.Exception)
            {
            }
            // Projection fills the remaining 80 to 99 percent: with 4 curves the calls report 84,
            // 89, 94 and 99. The value 100 is sent only once a non-empty block is complete.
            progress?.Invoke(80 + System.Math.Min(19, (i + 1) * 19 / System.Math.Max(1, sourceResult.Count)));
        }

        // Also null when every curve failed to project, so callers never receive an empty block.
        if (section.Count == 0) return null;

        // RefPoint is set to the same origin that the curves were translated to.
        section.RefPoint = targetOrigin;
        section.CopyAttributes(sectionPlane);
        section.UserData.CloneFrom(null); // else the 2D block would be a (live) section plane too
        progress?.Invoke(100);
        return section;
    }

    /// <summary>
    /// Builds planar cap faces for the solids and closed shells that the plane cuts. The tolerance
    /// it uses is scaled to the model size.
    /// </summary>
    internal static Face[] CreateLiveCaps(Model model, Plane plane)
    {
        if (model == null)
            return System.Array.Empty<Face>();

        var result = new System.Collections.Generic.List<Face>();
        double modelSize;
        try
        {
            // If the extent cannot be measured, a unit size is assumed so that a tolerance can
            // still be derived.
            modelSize = model.Extent.Size;
        }
        catch
        {
            modelSize = 1.0;
        }
        // The tolerance grows with model size but never drops below 100 times Precision.eps. A
        // model 1000 units across gives a scaled term of 1e-5, while any model of 1 unit or less
        // gives 1e-8, because the size is first clamped to at least 1.
        double tolerance = System.Math.Max(Precision.eps * 100.0, System.Math.Max(1.0, modelSize) * 1e-8);
        // Built once and reused for every intersection in the recursion.
        var planeSurface = new PlaneSurface(plane);

        for (int i = 0; i < model.Count; i++)
            CollectLiveCaps(model[i], plane, planeSurface, tolerance, result);

        return result.ToArray();
    }

    /// <summary>
    /// Follows the same walk as Collect, except that only closed shells are considered, faces add
    /// nothing, and block references are expanded through Decompose so that their children are
    /// capped too.
    /// </summary>
    private static void CollectLiveCaps(IGeoObject? geoObject, Plane plane, PlaneSurface planeSurface, double tolerance, System.Collections.Generic.List<Face> result)
    {
        if (geoObject == null || SectionPlaneManager.IsSectionPlane(geoObject))
            return;

        try
        {
            if (geoObject is Solid solid)
            {
                // A solid or closed shell for which the torus check returns true is skipped
                // entirely and yields no cap.
                if (solid.GetBoundingCube().Interferes(plane) && !IsZeroAreaTorusContact(solid.Shells, plane))
                    AddLiveCaps(solid.GetPlaneIntersection(planeSurface), plane, tolerance, result);
                return;
            }
            if (geoObject is Shell shell)
            {
                if (shell.IsClosed && shell.GetBoundingCube().Interferes(plane) && !IsZeroAreaTorusContact(new[] { shell }, plane))
                    AddLiveCaps(shell.GetPlaneIntersection(planeSurface), plane, tolerance, result);
                return;
            }
            if (geoObject is Block block)
            {
                for (int i = 0; i < block.Count; i++)
                    CollectLiveCaps(block.Item(i), plane, planeSurface, tolerance, result);
                return;
            }
            if (geoObject is BlockRef blockRef)
            {
                var children = blockRef.Decompose();
                for (int i = 0; i < children.Count; i++)
                    CollectLiveCaps(children[i], plane, planeSurface, tolerance, result);
            }
        }
        catch (System.Exception)
        {
        }
    }

    /// <summary>
    /// Turns one object's intersection curves into cap faces. When the curves split into two torus
    /// groups, each group is capped on its own and the method returns. A group cannot split again,
    /// because all its curves lie on one side, so the split check fails on the second pass.
    /// </summary>
    private static void AddLiveCaps(ICurve[]? curves, Plane plane, double tolerance, System.Collections.Generic.List<Face> result)
    {
        if (curves == null || curves.Length == 0) return;

        if (TrySplitTouchingTorusRegions(curves, plane, out ICurve[] firstTorusRegion, out ICurve[] secondTorusRegion))
        {
            AddLiveCaps(firstTorusRegion, plane, tolerance, result);
            AddLiveCaps(secondTorusRegion, plane, tolerance, result);
            return;
        }

        var curves2D = new System.Collections.Generic.List<ICurve2D>(curves.Length);
        for (int i = 0; i < curves.Length; i++)
        {
            if (curves[i] == null)
                continue;
            try
            {
                // Curves shorter than a tenth of the tolerance are dropped before projection.
                if (curves[i].Length <= tolerance * 0.1)
                    continue;
                // Curves lying on both a torus and a plane are wrapped in a ProjectedCurve built
                // with the tolerance; all other curves use their own GetProjectedCurve.
                ICurve2D projected = GetTorusPlaneSupport(curves[i]) != null
                    ? new ProjectedCurve(curves[i], new PlaneSurface(plane), true, BoundingRect.EmptyBoundingRect, tolerance)
                    : curves[i].GetProjectedCurve(plane);
                if (projected != null)
                    curves2D.Add(projected);
            }
            catch (System.Exception)
            {
            }
        }
        if (curves2D.Count == 0) return;

        CompoundShape? compound;
        try
        {
            // Reduce2D merges the projected curves within the tolerance.
            // KeepClosedSectionBoundaries then removes every segment that lies on no loop, and
            // CompoundShape assembles the remaining segments into shapes.
            var reducer = new Reduce2D
            {
                Precision = tolerance,
                BreakPolylines = true,
                OutputMode = Reduce2D.Mode.Simple
            };
            reducer.Add(curves2D.ToArray());
            ICurve2D[] segments = KeepClosedSectionBoundaries(reducer.Reduced, tolerance);
            compound = CompoundShape.CreateFromList(segments, tolerance);
            // Diagnostic output runs only when the IXVITO_TRACE_SECTION environment variable
            // equals 1. The per-curve dump is further limited to a plane whose location z is
            // within Precision.eps of 30 and whose normal is almost parallel to the z axis.
            if (System.Environment.GetEnvironmentVariable("IXVITO_TRACE_SECTION") == "1")
            {
                System.Console.WriteLine("[SectionCap] plane=" + plane.Location + "/" + plane.Normal + " source=" + curves.Length + " projected=" + curves2D.Count + " reduced=" + segments.Length + " parts=" + compound?.SimpleShapes?.Length);
                if (System.Math.Abs(plane.Location.z - 30.0) < Precision.eps && System.Math.Abs(plane.Normal.z) > 0.999)
                {
                    for (int i = 0; i < curves2D.Count; i++)
                        System.Console.WriteLine("[SectionCap] projected " + i + " " + curves2D[i].GetType().Name + " " + curves2D[i].StartPoint + " -> " + curves2D[i].EndPoint);
                    for (int i = 0; i < segments.Length; i++)
                        System.Console.WriteLine("[SectionCap] reduced " + i + " " + segments[i].GetType().Name + " " + segments[i].StartPoint + " -> " + segments[i].EndPoint);
                }
            }
        }
        catch (System.Exception)
        {
            // Any failure while reducing or assembling abandons all caps for this set of curves.
            return;
        }
        if (compound?.SimpleShapes == null)
            return;

        var capSurface = new PlaneSurface(plane);
        for (int i = 0; i < compound.SimpleShapes.Length; i++)
        {
            SimpleShape shape = compound.SimpleShapes[i];
            // Shapes whose area is at most the squared tolerance are skipped: with a tolerance of
            // 1e-5, any shape of area 1e-10 or less is dropped.
            if (shape == null || shape.Area <= tolerance * tolerance)
                continue;
            try
            {
                Face? cap = Face.MakeFace(capSurface.Clone(), shape.Clone());
                if (cap == null)
                    continue;
                // Each edge whose 3D curve lies on a torus and a plane gets a ProjectedCurve on
                // the cap surface as its 2D curve. The edge keeps its orientation relative to this
                // face.
                foreach (Edge edge in cap.AllEdges)
                    if (edge.Curve3D != null && GetTorusPlaneSupport(edge.Curve3D) != null)
                    {
                        bool forward = edge.Forward(cap);
                        edge.SetPrimary(cap, new ProjectedCurve(edge.Curve3D, cap.Surface, forward, BoundingRect.EmptyBoundingRect, tolerance), forward);
                    }
                cap.ColorDef = LiveCapColor;
                result.Add(cap);
            }
            catch (System.Exception)
            {
            }
        }
    }

    /// <summary>
    /// Keeps only the curves that lie on some closed loop. Endpoints closer than the tolerance are
    /// merged with a union-find whose lookups use a grid of tolerance-sized cells. The merged
    /// endpoints and the curves then form a multigraph, and an iterative depth-first search finds
    /// bridges, which are dropped. For example, a triangle with a dangling line at one corner keeps
    /// its three sides and loses the line, and a line linking two separate loops is dropped too.
    /// The tolerance must be positive, because it divides the coordinates.
    /// </summary>
    private static ICurve2D[] KeepClosedSectionBoundaries(ICurve2D[] curves, double tolerance)
    {
        var points = new System.Collections.Generic.List<GeoPoint2D>();
        var parent = new System.Collections.Generic.List<int>();
        var cells = new System.Collections.Generic.Dictionary<(double, double), System.Collections.Generic.List<int>>();
        // Finds a node's representative, halving the path on the way so that later lookups are
        // shorter.
        int Root(int node) { while (parent[node] != node) { parent[node] = parent[parent[node]]; node = parent[node]; } return node; }
        int AddPoint(GeoPoint2D point)
        {
            int index = points.Count;
            points.Add(point);
            parent.Add(index);
            // A point within the tolerance of another always lies in the same cell or an adjacent
            // one, so scanning the 3 by 3 block of cells finds every such neighbour. Each match
            // joins the new point's set to that neighbour's set.
            double cx = System.Math.Floor(point.x / tolerance);
            double cy = System.Math.Floor(point.y / tolerance);
            for (int ix = -1; ix <= 1; ix++)
                for (int iy = -1; iy <= 1; iy++)
                    if (cells.TryGetValue((cx + ix, cy + iy), out var bucket))
                        foreach (int other in bucket)
                            if ((point | points[other]) <= tolerance)
                                parent[Root(index)] = Root(other);
            if (!cells.TryGetValue((cx, cy), out var owned))
                cells.Add((cx, cy), owned = new System.Collections.Generic.List<int>());
            owned.Add(index);
            return index;
        }

        int[] start = new int[curves.Length], end = new int[curves.Length];
        for (int i = 0; i < curves.Length; i++) { start[i] = AddPoint(curves[i].StartPoint); end[i] = AddPoint(curves[i].EndPoint); }
        // Edges are attached only to set representatives, so all other indices keep empty lists
        // and are skipped as search roots. A curve whose two ends merge into one point becomes a
        // self-loop, listed twice on that node, and is never marked as a bridge.
        var graph = new System.Collections.Generic.List<(int node, int curve)>[points.Count];
        for (int i = 0; i < graph.Length; i++) graph[i] = new System.Collections.Generic.List<(int, int)>();
        for (int i = 0; i < curves.Length; i++)
        {
            int a = Root(start[i]), b = Root(end[i]);
            graph[a].Add((b, i)); graph[b].Add((a, i));
        }
        // A discovery time of 0 marks an unvisited node, which is why the clock starts at 1. The
        // cursor array holds each node's next unexplored edge, which lets an explicit stack
        // replace recursion.
        var discovery = new int[points.Count]; var low = new int[points.Count]; var parentNode = new int[points.Count]; var parentCurve = new int[points.Count]; var cursor = new int[points.Count];
        var bridge = new bool[curves.Length]; int clock = 0;
        var stack = new System.Collections.Generic.Stack<int>();
        for (int root = 0; root < points.Count; root++)
            if (discovery[root] != 0 || graph[root].Count == 0) continue;
            else { parentNode[root] = parentCurve[root] = -1; discovery[root] = low[root] = ++clock; stack.Push(root); while (stack.Count > 0) {
                int node = stack.Peek();
                if (cursor[node] < graph[node].Count)
                {
                    var edge = graph[node][cursor[node]++];
                    // The edge back to the parent is skipped by curve index rather than by node.
                    // As a result, two curves joining the same pair of points count as a loop, and
                    // neither becomes a bridge.
                    if (edge.curve != parentCurve[node])
                    {
                        if (discovery[edge.node] == 0) { parentNode[edge.node] = node; parentCurve[edge.node] = edge.curve; discovery[edge.node] = low[edge.node] = ++clock; stack.Push(edge.node); }
                        else low[node] = System.Math.Min(low[node], discovery[edge.node]);
                    }
                }
                else
                {
                    stack.Pop();
                    int previous = parentNode[node];
                    if (previous >= 0)
                    {
                        // When a child cannot reach back above its parent, the curve linking them
                        // is a bridge. The child's low value is then passed up to the parent.
                        if (low[node] > discovery[previous]) bridge[parentCurve[node]] = true;
                        low[previous] = System.Math.Min(low[previous], low[node]);
                    }
                }
            } }
        var kept = new System.Collections.Generic.List<ICurve2D>(curves.Length);
        for (int i = 0; i < curves.Length; i++) if (!bridge[i]) kept.Add(curves[i]);
        return kept.ToArray();
    }

    /// <summary>
    /// Returns true only for a single shell made entirely of faces with one torus geometry. The
    /// plane, in the torus's unit coordinates, must have its normal along the z axis and lie at a
    /// distance from the origin equal to the derived radius value, within 1e-12.
    /// </summary>
    private static bool IsZeroAreaTorusContact(Shell[] shells, Plane plane)
    {
        if (shells.Length != 1 || shells[0].Faces.Length == 0 || shells[0].Faces[0].Surface is not ToroidalSurface sourceTorus)
            return false;

        ModOp unit = sourceTorus.ToUnit;
        Plane unitPlane = new Plane(unit * plane.Location, unit * plane.DirectionX, unit * plane.DirectionY);
        // The derived value is the unit-space x coordinate of the surface point at parameter (0,
        // 0), minus 1. Only values strictly between 0 and 1 are accepted.
        double majorRadius = (unit * sourceTorus.PointAt(GeoPoint2D.Origin)).x - 1.0;
        if (majorRadius <= 0.0 ||
            majorRadius >= 1.0 ||
            !Precision.SameDirection(unitPlane.Normal, GeoVector.ZAxis, false) ||
            System.Math.Abs(System.Math.Abs(unitPlane.Distance(GeoPoint.Origin)) - majorRadius) > 1e-12)
            return false;

        foreach (Face face in shells[0].Faces)
            if (face.Surface is not ToroidalSurface torus ||
                !sourceTorus.SameGeometry(face.Area.GetExtent(), torus, face.Area.GetExtent(),
                    Precision.eps, out _))
                return false;
        return true;
    }

    /// <summary>
    /// Splits the curves of a torus-and-plane cut into two groups. This happens when the plane, in
    /// the torus's unit coordinates, contains the z direction and lies 1 minus the derived radius
    /// value from the origin, within 1e-12. It fails if any curve lies on a different torus or on
    /// no torus-plane pair, if any curve falls within 1e-10 of the dividing line, or if either side
    /// ends up empty. On failure both outputs are null.
    /// </summary>
    private static bool TrySplitTouchingTorusRegions(ICurve[] curves, Plane plane, out ICurve[] first, out ICurve[] second)
    {
        first = second = null;
        ToroidalSurface sourceTorus = GetTorusPlaneSupport(curves[0]);
        if (sourceTorus == null)
            return false;

        ModOp unit = sourceTorus.ToUnit;
        Plane unitPlane = new Plane(unit * plane.Location, unit * plane.DirectionX, unit * plane.DirectionY);
        double majorRadius = (unit * sourceTorus.PointAt(GeoPoint2D.Origin)).x - 1.0;
        if (majorRadius <= 0.0 || majorRadius >= 1.0 ||
            !Precision.IsPerpendicular(unitPlane.Normal, GeoVector.ZAxis, false) ||
            System.Math.Abs(System.Math.Abs(unitPlane.Distance(GeoPoint.Origin)) - (1.0 - majorRadius)) > 1e-12)
            return false;

        // This direction lies in the plane and is perpendicular to the z axis. The sign of each
        // curve's point at parameter 0.5 along it, taken in unit space, decides that curve's
        // group.
        GeoVector radialNormal = (GeoVector.ZAxis ^ unitPlane.Normal).Normalized;
        var positive = new System.Collections.Generic.List<ICurve>();
        var negative = new System.Collections.Generic.List<ICurve>();
        foreach (ICurve curve in curves)
        {
            ToroidalSurface other = GetTorusPlaneSupport(curve);
            if (other == null || !sourceTorus.SameGeometry(BoundingRect.EmptyBoundingRect, other, BoundingRect.EmptyBoundingRect, Precision.eps, out _))
                return false;
            double side = (unit * curve.PointAt(0.5) - GeoPoint.Origin) * radialNormal;
            if (System.Math.Abs(side) < 1e-10)
                return false;
            (side > 0.0 ? positive : negative).Add(curve);
        }
        if (positive.Count == 0 || negative.Count == 0)
            return false;

        first = positive.ToArray();
        second = negative.ToArray();
        return true;
    }

    /// <summary>
    /// Returns the torus when the curve, or the source curve that a SurfaceCurve was projected
    /// from, is the intersection of a torus and a plane in either order. Otherwise it returns null.
    /// </summary>
    private static ToroidalSurface GetTorusPlaneSupport(ICurve curve)
    {
        if (curve is SurfaceCurve surfaceCurve && surfaceCurve.TryGetProjectedSourceCurve(out ICurve source))
            curve = source;
        if (!(curve is IDualSurfaceCurve dual))
            return null;
        if (dual.Surface1 is ToroidalSurface torus1 && dual.Surface2 is PlaneSurface)
            return torus1;
        if (dual.Surface2 is ToroidalSurface torus2 && dual.Surface1 is PlaneSurface)
            return torus2;
        return null;
    }

    /// <summary>
    /// Only curves that are also geometric objects are added; a null array adds nothing.
    /// </summary>
    private static void AddCurves(ICurve[]? curves, GeoObjectList result)
    {
        if (curves == null)
            return;

        for (int i = 0; i < curves.Length; i++)
            if (curves[i] is IGeoObject geoObject)
                result.Add(geoObject);
    }

}
