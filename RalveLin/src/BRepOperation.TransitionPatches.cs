/*
 * Closes small holes in a shell's boundary by adding transition faces that take open edges (edges
 * with a primary face and no secondary face) as their second face. Two open edges that meet at
 * both ends get a ruled face between them. Three or four open edges forming a closed loop get a
 * Coons-style NURBS fill face, after the loop edges are ordered head to tail and short gaps at
 * planar line connectors are snapped. A pair of coincident open edges can instead be merged into
 * one shared edge. Every fill attempt that fails removes or detaches its face before returning,
 * and a last helper sums up face-to-edge topology as a text line for tracing.
 */
namespace RalveLin {
public partial class BRepOperation : OctTree<BRepItem> {
    /// <summary>
    /// Builds a ruled surface between the two open edges and tries two ways to close the hole with
    /// it. First, a face trimmed by the unit rectangle is added and the shell is left to sew its
    /// boundary to the two edges. Failing that, a face is built straight from the two existing
    /// edges with hand-made pcurves. It succeeds only when the shell ends up with no open edges.
    /// Otherwise the face is removed again and false is returned.
    /// </summary>
    private static bool TryAttachTwoEdgeRuledTransitionPatchForIxviTo(
      RalveLin.GeoObject.Shell shell,
      Edge firstEdge,
      Edge secondEdge,
      double tolerance,
      string diagnosticName )
    {
      // Every rejection goes through this local helper, so the caller sees only a plain true or
      // false.
      bool RejectPatch( string reason )
      {
        return false;
      }

      if (shell == null || firstEdge == null || secondEdge == null)
        return RejectPatch( "invalid input" );

      if (firstEdge.Curve3D == null || secondEdge.Curve3D == null)
        return RejectPatch( "missing curve" );

      // An edge counts as open when it has a primary face and no secondary face; only such an edge
      // can take the patch as its second face.
      if (firstEdge.PrimaryFace == null || firstEdge.SecondaryFace != null)
        return RejectPatch( "first edge not open" );

      if (secondEdge.PrimaryFace == null || secondEdge.SecondaryFace != null)
        return RejectPatch( "second edge not open" );

      if (!EdgesShareBothEndpointsForIxviTo( firstEdge, secondEdge, tolerance ))
        return RejectPatch( "endpoints do not match" );

      RalveLin.GeoObject.Face patch = null;
      try {
        RalveLin.GeoObject.ICurve firstCurve = firstEdge.Curve3D.Clone();
        RalveLin.GeoObject.ICurve secondCurve = secondEdge.Curve3D.Clone();
        // The ruled surface is built from these clones, and the second one may be reversed below.
        if (firstCurve == null || secondCurve == null)
          return RejectPatch( "curve clone failed" );

        // The | operator gives the gap between two points. For example, if the first curve runs A
        // to B and the second runs B to A, direct is about 2·|AB| while crossed is about zero, so
        // the second curve gets reversed.
        double direct = (firstCurve.StartPoint | secondCurve.StartPoint)
                        + (firstCurve.EndPoint | secondCurve.EndPoint);
        double crossed = (firstCurve.StartPoint | secondCurve.EndPoint)
                        + (firstCurve.EndPoint | secondCurve.StartPoint);
        // Reversing makes both curves run the same way, so rulings join matching ends and the
        // surface does not twist across itself.
        if (crossed < direct) {
          secondCurve.Reverse();
          direct = crossed;
        }

        // The check allows ten times the tolerance on the summed end gaps: with tolerance 0.001,
        // up to 0.01 passes.
        if (direct > tolerance * 10.0)
          return RejectPatch( "curve endpoint direction mismatch" );

        RuledSurface ruledSurface = new RuledSurface( firstCurve, secondCurve );
        // In the unit rectangle u runs along the curves and v runs from the first curve to the
        // second. Because the curves share both endpoints, the rectangle sides at u=0 and u=1
        // collapse to points.
        patch = RalveLin.GeoObject.Face.MakeFace( ruledSurface,
          new RalveLin.Shapes.SimpleShape(
            RalveLin.Shapes.Border.MakeRectangle( 0.0, 1.0, 0.0, 1.0 ) ) );
        if (patch == null)
          return RejectPatch( "rectangle face failed" );

        try {
          // Only the collapsed side edges have start and end within tolerance. Each is closed onto
          // the patch itself by making the patch its secondary face too, so those edges do not
          // stay open.
          foreach (Edge edge in patch.AllEdges) {
            if (edge == null || edge.SecondaryFace != null)
              continue;
            GeoPoint start = edge.Vertex1 != null
              ? edge.Vertex1.Position
              : edge.Curve3D.StartPoint;
            GeoPoint end = edge.Vertex2 != null
              ? edge.Vertex2.Position
              : edge.Curve3D.EndPoint;
            if ((start | end) > tolerance)
              continue;
            RalveLin.Curve2D.ICurve2D pcurve2D = edge.Curve2D( patch )?.Clone();
            if (pcurve2D != null)
              edge.SetSecondary( patch, pcurve2D, edge.Forward( patch ) );
          }
        } catch {
        }

        // The orientation is flipped once if the face fails its check; the result of the second
        // check is not used.
        if (!patch.CheckConsistency()) {
          patch.ReverseOrientation();
          patch.CheckConsistency();
        }

        RalveLin.GeoObject.Face targetFace = firstEdge.PrimaryFace
          ?? secondEdge.PrimaryFace;
        if (targetFace != null)
          patch.CopyAttributes( targetFace );

        // After the face is added, TryConnectOpenEdges is relied on to join the patch's curve
        // edges with firstEdge and secondEdge.
        shell.AddIntegratedFace( patch, true );
        try { shell.TryConnectOpenEdges(); } catch { }
        try { shell.RecalcVertices(); } catch { }

        // If the open-edge query throws, int.MaxValue stays in place and counts as failure.
        int remainingOpen = int.MaxValue;
        try { remainingOpen = shell.OpenEdges.Length; } catch { }
        if (remainingOpen == 0)
          return true;

        // This is the fallback: the rectangle face is taken out again, and a face is then built
        // directly on the two original edges.
        shell.RemoveFace( patch );
        DetachRejectedLocalPatchForIxviTo( patch, new Edge[] { firstEdge, secondEdge } );
        patch = RalveLin.GeoObject.Face.Construct();
        // The first pcurve runs along v=0 from u=0 to u=1. The second runs along v=1 from u=1 back
        // to u=0, so the two follow one loop direction in the parameter plane. The collapsed sides
        // at u=0 and u=1 need no edge.
        RalveLin.Curve2D.ICurve2D firstPCurve = new RalveLin.Curve2D.Line2D(
          new GeoPoint2D( 0.0, 0.0 ), new GeoPoint2D( 1.0, 0.0 ) );
        RalveLin.Curve2D.ICurve2D secondPCurve = new RalveLin.Curve2D.Line2D(
          new GeoPoint2D( 1.0, 1.0 ), new GeoPoint2D( 0.0, 1.0 ) );
        // Each forward flag comes from comparing the pcurve's direction on the ruled surface with
        // the edge's own 3D direction.
        bool firstForward = IxviToCurve2DMatchesEdgeDirection(
          ruledSurface, firstPCurve, firstEdge );
        bool secondForward = IxviToCurve2DMatchesEdgeDirection(
          ruledSurface, secondPCurve, secondEdge );
        firstEdge.SetSecondary( patch, firstPCurve, firstForward );
        secondEdge.SetSecondary( patch, secondPCurve, secondForward );
        patch.Set( ruledSurface, new Edge[] { firstEdge, secondEdge },
          null, false, true );
        if (!patch.CheckConsistency()) {
          patch.ReverseOrientation();
          patch.CheckConsistency();
        }
        if (targetFace != null)
          patch.CopyAttributes( targetFace );
        shell.AddIntegratedFace( patch, true );
        try { shell.TryConnectOpenEdges(); } catch { }
        try { shell.RecalcVertices(); } catch { }
        remainingOpen = int.MaxValue;
        try { remainingOpen = shell.OpenEdges.Length; } catch { }
        if (remainingOpen == 0)
          return true;

        // Both attempts have failed here, so the shell is restored and the two edges are detached
        // from the patch.
        shell.RemoveFace( patch );
        DetachRejectedLocalPatchForIxviTo( patch, new Edge[] { firstEdge, secondEdge } );
        return false;
      } catch (System.Exception) {
        // Whichever patch was current when the exception was thrown, first or second, is detached
        // from the two edges.
        if (patch != null)
          DetachRejectedLocalPatchForIxviTo( patch, new Edge[] { firstEdge, secondEdge } );
        return false;
      }
    }

    /// <summary>
    /// Two vertices count as the same loop vertex if they are the same object or their positions
    /// lie within tolerance. A null vertex, or an exception while reading a position, gives false.
    /// </summary>
    private static bool SameLoopVertexForIxviTo( Vertex first, Vertex second, double tolerance )
    {
      if (first == null || second == null)
        return false;
      if (object.ReferenceEquals( first, second ))
        return true;

      try {
        return (first.Position | second.Position) <= tolerance;
      } catch {
        return false;
      }
    }

    /// <summary>
    /// Orders edges into one closed chain by greedy search. It starts with edges[0] and at each
    /// step takes the first remaining edge with an end at the current loop end. Example: a(P→Q),
    /// b(R→Q), c(R→P) gives a forward (end Q), b reversed since its Vertex2 is Q (end R), and c
    /// forward (end P = start). The result is [a,b,c] with flags [T,F,T]. It fails if an edge is
    /// left over or the chain does not close.
    /// </summary>
    private static bool TryOrderOpenEdgeLoopForIxviTo(
      Edge[] edges,
      double tolerance,
      out Edge[] ordered,
      out bool[] forward )
    {
      ordered = null;
      forward = null;
      if (edges == null || edges.Length < 3)
        return false;

      // The first pass walks edges[0] from Vertex1 to Vertex2; if it does not close, the second
      // pass starts the other way round.
      for (int startDirection = 0; startDirection < 2; ++startDirection) {
        System.Collections.Generic.List<Edge> remaining =
          new System.Collections.Generic.List<Edge>( edges );
        System.Collections.Generic.List<Edge> chain =
          new System.Collections.Generic.List<Edge>();
        System.Collections.Generic.List<bool> chainForward = new System.Collections.Generic.List<bool>();

        Edge firstEdge = remaining[0];
        // A null first edge or a missing vertex ends the search at once, without trying the other
        // direction.
        if (firstEdge == null || firstEdge.Vertex1 == null || firstEdge.Vertex2 == null)
          return false;

        bool firstForward = startDirection == 0;
        Vertex loopStart = firstForward ? firstEdge.Vertex1 : firstEdge.Vertex2;
        Vertex loopEnd = firstForward ? firstEdge.Vertex2 : firstEdge.Vertex1;
        chain.Add( firstEdge );
        chainForward.Add( firstForward );
        remaining.RemoveAt( 0 );

        bool brokeLoop = false;
        while (remaining.Count > 0) {
          int nextIndex = -1;
          bool nextForward = true;
          for (int i = 0; i < remaining.Count; ++i) {
            Edge candidate = remaining[i];
            // An edge with a missing vertex is never picked, so it stays in remaining and the pass
            // ends as a broken loop.
            if (candidate == null || candidate.Vertex1 == null || candidate.Vertex2 == null)
              continue;
            // Vertex1 is tested first, so an edge touching the loop end at both ends is taken
            // forward.
            if (SameLoopVertexForIxviTo( candidate.Vertex1, loopEnd, tolerance )) {
              nextIndex = i;
              nextForward = true;
              break;
            }
            if (SameLoopVertexForIxviTo( candidate.Vertex2, loopEnd, tolerance )) {
              nextIndex = i;
              nextForward = false;
              break;
            }
          }

          if (nextIndex < 0) {
            brokeLoop = true;
            break;
          }

          Edge nextEdge = remaining[nextIndex];
          remaining.RemoveAt( nextIndex );
          chain.Add( nextEdge );
          chainForward.Add( nextForward );
          loopEnd = nextForward ? nextEdge.Vertex2 : nextEdge.Vertex1;
        }

        // Success needs every edge used and the last end back at the start vertex.
        if (!brokeLoop && SameLoopVertexForIxviTo( loopEnd, loopStart, tolerance )) {
          ordered = chain.ToArray();
          forward = chainForward.ToArray();
          return true;
        }
      }

      return false;
    }

    /// <summary>
    /// Groups the truly open edges into clusters by vertex proximity. It keeps each cluster of
    /// three or more edges that orders into one closed chain, returned in chain order but without
    /// direction flags. Fewer than three open edges gives an empty list.
    /// </summary>
    private static System.Collections.Generic.List<Edge[]> CollectClosedOpenEdgeLoopsForIxviTo(
      Edge[] openEdges,
      double tolerance )
    {
      System.Collections.Generic.List<Edge[]> loops =
        new System.Collections.Generic.List<Edge[]>();
      if (openEdges == null || openEdges.Length < 3)
        return loops;

      System.Collections.Generic.List<Edge> candidates =
        new System.Collections.Generic.List<Edge>();
      for (int i = 0; i < openEdges.Length; ++i) {
        Edge edge = openEdges[i];
        if (edge != null && edge.Curve3D != null && edge.PrimaryFace != null
          && edge.SecondaryFace == null && edge.Vertex1 != null && edge.Vertex2 != null)
          candidates.Add( edge );
      }

      // Flood fill: each pass over the remaining candidates adds any edge touching the cluster,
      // and passes repeat until one adds nothing. Walking backward lets RemoveAt run without
      // skipping entries.
      while (candidates.Count > 0) {
        System.Collections.Generic.List<Edge> component =
          new System.Collections.Generic.List<Edge>();
        component.Add( candidates[0] );
        candidates.RemoveAt( 0 );

        bool grown;
        do {
          grown = false;
          for (int i = candidates.Count - 1; i >= 0; --i) {
            Edge candidate = candidates[i];
            bool touches = false;
            for (int k = 0; k < component.Count && !touches; ++k) {
              Edge member = component[k];
              touches = SameLoopVertexForIxviTo( candidate.Vertex1, member.Vertex1, tolerance )
                || SameLoopVertexForIxviTo( candidate.Vertex1, member.Vertex2, tolerance )
                || SameLoopVertexForIxviTo( candidate.Vertex2, member.Vertex1, tolerance )
                || SameLoopVertexForIxviTo( candidate.Vertex2, member.Vertex2, tolerance );
            }
            if (touches) {
              component.Add( candidate );
              candidates.RemoveAt( i );
              grown = true;
            }
          }
        } while (grown);

        Edge[] ordered;
        bool[] forward;
        if (component.Count >= 3
          && TryOrderOpenEdgeLoopForIxviTo( component.ToArray(), tolerance, out ordered, out forward ))
          loops.Add( ordered );
      }

      return loops;
    }

    /// <summary>
    /// Linear blend: parameter 0 gives first, 1 gives second, and 0.5 the midpoint.
    /// </summary>
    private static GeoPoint BlendPointsForIxviTo( GeoPoint first, GeoPoint second, double parameter )
    {
      return first + parameter * (second - first);
    }

    /// <summary>
    /// Turns a point into a vector from the origin, so points can be weighted and summed as in the
    /// Coons formula below.
    /// </summary>
    private static GeoVector PointVectorForIxviTo( GeoPoint point )
    {
      return point - GeoPoint.Origin;
    }

    /// <summary>
    /// Samples a bilinearly blended Coons patch on a sampleCount × sampleCount grid and uses the
    /// samples as control points of a NURBS surface of degree 2 in each direction. The curves must
    /// run head to tail around the loop, with curve parameters in 0..1. Curve 0 is the v=0 side
    /// along u, curve 1 is the u=1 side along v, and curves 2 and 3 are reversed to give the v=1
    /// and u=0 sides. With three curves the u=0 side collapses to the start point of curve 0.
    /// </summary>
    private static RalveLin.GeoObject.NurbsSurface MakeCoonsTransitionSurfaceForIxviTo(
      RalveLin.GeoObject.ICurve[] orientedCurves,
      int sampleCount )
    {
      if (orientedCurves == null
        || ((orientedCurves.Length != 3 && orientedCurves.Length != 4)
            || sampleCount < 5))
        return null;

      RalveLin.GeoObject.ICurve c0 = orientedCurves[0];
      RalveLin.GeoObject.ICurve c1 = orientedCurves[1];
      RalveLin.GeoObject.ICurve left = null;
      if (c0 == null || c1 == null)
        return null;

      RalveLin.GeoObject.ICurve d0;
      if (orientedCurves.Length == 3) {
        // Curve 2 runs back toward the loop start, so reversing a clone makes it run in +u like
        // curve 0.
        d0 = orientedCurves[2].Clone();
        if (d0 == null)
          return null;
        d0.Reverse();
      } else {
        d0 = orientedCurves[2].Clone();
        left = orientedCurves[3].Clone();
        if (d0 == null || left == null)
          return null;
        d0.Reverse();
        left.Reverse();
      }

      GeoPoint p00 = c0.StartPoint;
      System.Func<double, GeoPoint> leftPoint = ( v ) =>
        left != null ? left.PointAt( v ) : p00;
      GeoPoint p10 = c0.EndPoint;
      GeoPoint p11 = c1.EndPoint;
      // In the triangle case the reversed curve 2 starts at c0's start, so the corner at (0,1)
      // equals p00.
      GeoPoint p01 = orientedCurves.Length == 3 ? p00 : d0.StartPoint;
      GeoPoint[,] controlPoints = new GeoPoint[sampleCount, sampleCount];

      for (int i = 0; i < sampleCount; ++i) {
        // With sampleCount 17, u steps by 1/16; for example i=8 gives u=0.5.
        double u = i / (double)( sampleCount - 1 );
        GeoPoint pBottom = c0.PointAt( u );
        GeoPoint pTop = d0.PointAt( u );

        for (int j = 0; j < sampleCount; ++j) {
          double v = j / (double)( sampleCount - 1 );
          GeoPoint pRight = leftPoint( v );
          GeoPoint pLeft = c1.PointAt( v );

          GeoPoint lower = BlendPointsForIxviTo( p00, p10, u );
          GeoPoint upper = BlendPointsForIxviTo( p01, p11, u );
          GeoPoint corner = BlendPointsForIxviTo( lower, upper, v );

          // This is P(u,v) = (1−v)·bottom(u) + v·top(u) + (1−u)·side at u=0 + u·side at u=1 − the
          // bilinear corner blend. At u=v=0 it gives p00 + p00 − p00 = p00, so the grid passes
          // through the corners when the curve ends meet.
          GeoVector combined = (1.0 - v) * PointVectorForIxviTo( pBottom )
                             + v * PointVectorForIxviTo( pTop )
                             + (1.0 - u) * PointVectorForIxviTo( pRight )
                             + u * PointVectorForIxviTo( pLeft )
                             - PointVectorForIxviTo( corner );
          controlPoints[i, j] = GeoPoint.Origin + combined;
        }
      }

      return new RalveLin.GeoObject.NurbsSurface( controlPoints,
        System.Math.Min( 2, sampleCount - 1 ),
        System.Math.Min( 2, sampleCount - 1 ),
        false, false );
    }

    /// <summary>
    /// Measures how far the surface strays from the boundary curves. It takes 17 points on each
    /// curve at parameters 0, 1/16, …, 1, projects each onto the surface with PositionOf and
    /// PointAt, and returns the largest distance. A null input, a null curve or any exception gives
    /// double.MaxValue, so callers reject. An empty array gives 0.
    /// </summary>
    private static double MaxCurveSurfaceGapForIxviTo(
      RalveLin.GeoObject.ISurface surface,
      RalveLin.GeoObject.ICurve[] curves )
    {
      if (surface == null || curves == null)
        return double.MaxValue;

      double maxGap = 0.0;
      try {
        for (int curveIndex = 0; curveIndex < curves.Length; ++curveIndex) {
          RalveLin.GeoObject.ICurve curve = curves[curveIndex];
          if (curve == null)
            return double.MaxValue;

          for (int sample = 0; sample <= 16; ++sample) {
            double parameter = sample / 16.0;
            GeoPoint point = curve.PointAt( parameter );
            GeoPoint surfacePoint = surface.PointAt( surface.PositionOf( point ) );
            double gap = surfacePoint | point;
            if (gap > maxGap)
              maxGap = gap;
          }
        }
      } catch {
        return double.MaxValue;
      }

      return maxGap;
    }

    /// <summary>
    /// Gives where the edge ends when walked in the given direction: Vertex2 if forward, otherwise
    /// Vertex1. It falls back to the curve's end and returns the origin when nothing is available.
    /// </summary>
    private static GeoPoint OrientedEndPointForIxviTo( Edge edge, bool forward )
    {
      if (edge == null)
        return GeoPoint.Origin;
      if (forward) {
        if (edge.Vertex2 != null)
          return edge.Vertex2.Position;
        if (edge.Curve3D != null)
          return edge.Curve3D.EndPoint;
      } else {
        if (edge.Vertex1 != null)
          return edge.Vertex1.Position;
        if (edge.Curve3D != null)
          return edge.Curve3D.StartPoint;
      }
      return GeoPoint.Origin;
    }

    /// <summary>
    /// Mirror of the end-point helper: it gives Vertex1 for forward and Vertex2 otherwise, with the
    /// same fallbacks.
    /// </summary>
    private static GeoPoint OrientedStartPointForIxviTo( Edge edge, bool forward )
    {
      if (edge == null)
        return GeoPoint.Origin;
      if (forward) {
        if (edge.Vertex1 != null)
          return edge.Vertex1.Position;
        if (edge.Curve3D != null)
          return edge.Curve3D.StartPoint;
      } else {
        if (edge.Vertex2 != null)
          return edge.Vertex2.Position;
        if (edge.Curve3D != null)
          return edge.Curve3D.EndPoint;
      }
      return GeoPoint.Origin;
    }

    /// <summary>
    /// Moves one end of a straight edge on a planar face to the target projected onto that plane.
    /// The vertex, the 3D line and the pcurve on the face are all updated. snapOrientedEnd picks
    /// the end reached when walking in the loop direction. For example, forward=false with
    /// snapOrientedEnd=true moves Vertex1 and StartPoint, since a reversed edge ends at its start.
    /// </summary>
    private static bool TrySnapPlanarLineOpenEdgeEndpointForIxviTo(
      Edge edge,
      bool forward,
      bool snapOrientedEnd,
      GeoPoint target )
    {
      if (edge == null || edge.Curve3D == null || !(edge.Curve3D is RalveLin.GeoObject.Line)
        || edge.PrimaryFace == null || !(edge.PrimaryFace.Surface is RalveLin.GeoObject.PlaneSurface))
        return false;

      try {
        RalveLin.GeoObject.Face face = edge.PrimaryFace;
        // Projecting through the plane's parameters keeps the moved point on the planar face even
        // if the target lies off it.
        GeoPoint2D target2D = face.Surface.PositionOf( target );
        GeoPoint projected = face.Surface.PointAt( target2D );
        bool startEnd = snapOrientedEnd ? !forward : forward;
        Vertex vertex = startEnd ? edge.Vertex1 : edge.Vertex2;
        if (vertex != null) {
          vertex.Position = projected;
          // The vertex's cached face position is replaced so it matches the new 3D position.
          try { vertex.RemovePositionOnFace( face ); } catch { }
          try { vertex.AddPositionOnFace( face, target2D ); } catch { }
        }

        if (startEnd)
          edge.Curve3D.StartPoint = projected;
        else
          edge.Curve3D.EndPoint = projected;

        RalveLin.Curve2D.ICurve2D pcurve = edge.Curve2D( face );
        if (pcurve != null) {
          bool edgeForward = true;
          try { edgeForward = edge.Forward( face ); } catch { }
          // If the edge runs with the face, the pcurve's start matches the 3D start; otherwise the
          // ends swap.
          bool pcurveStartEnd = startEnd ? edgeForward : !edgeForward;
          if (pcurveStartEnd)
            pcurve.StartPoint = target2D;
          else
            pcurve.EndPoint = target2D;
        }
        return true;
      } catch {
        return false;
      }
    }

    /// <summary>
    /// Closes small gaps between consecutive loop edges, including the gap from the last edge back
    /// to the first. A gap is handled when it lies above Precision.eps·1000 and within
    /// snapTolerance, and one side is a straight edge on a plane while the other lies on a swept,
    /// ruled, extrusion or NURBS face. Only the planar line moves, toward the other edge's point.
    /// Example: with snapTolerance 0.5 a gap of 0.1 is snapped and 0.8 is left alone. It returns
    /// the number of gaps snapped.
    /// </summary>
    private static int SnapPlanarConnectorEndpointsInOpenLoopForIxviTo(
      Edge[] ordered,
      bool[] forward,
      double snapTolerance,
      string diagnosticName,
      bool trace )
    {
      if (ordered == null || forward == null || ordered.Length != forward.Length)
        return 0;

      int snapped = 0;
      for (int i = 0; i < ordered.Length; ++i) {
        int next = (i + 1) % ordered.Length;
        Edge first = ordered[i];
        Edge second = ordered[next];
        if (first == null || second == null)
          continue;

        GeoPoint firstEnd = OrientedEndPointForIxviTo( first, forward[i] );
        GeoPoint secondStart = OrientedStartPointForIxviTo( second, forward[next] );
        double gap = firstEnd | secondStart;
        if (gap <= Precision.eps * 1000.0 || gap > snapTolerance)
          continue;

        bool firstPlanarLine = first.Curve3D is RalveLin.GeoObject.Line
          && first.PrimaryFace != null
          && first.PrimaryFace.Surface is RalveLin.GeoObject.PlaneSurface;
        bool secondPlanarLine = second.Curve3D is RalveLin.GeoObject.Line
          && second.PrimaryFace != null
          && second.PrimaryFace.Surface is RalveLin.GeoObject.PlaneSurface;
        bool firstSweptFace = first.PrimaryFace != null
          && (first.PrimaryFace.Surface is GeneralSweptCurve
            || first.PrimaryFace.Surface is RalveLin.GeoObject.NurbsSurface
            || first.PrimaryFace.Surface is RalveLin.GeoObject.SurfaceOfLinearExtrusion
            || first.PrimaryFace.Surface is RuledSurface);
        bool secondSweptFace = second.PrimaryFace != null
          && (second.PrimaryFace.Surface is GeneralSweptCurve
            || second.PrimaryFace.Surface is RalveLin.GeoObject.NurbsSurface
            || second.PrimaryFace.Surface is RalveLin.GeoObject.SurfaceOfLinearExtrusion
            || second.PrimaryFace.Surface is RuledSurface);

        bool changed = false;
        // If both sides qualify, the first edge is moved; the edge on the curved face is never
        // moved.
        if (firstPlanarLine && secondSweptFace)
          changed = TrySnapPlanarLineOpenEdgeEndpointForIxviTo(
            first, forward[i], true, secondStart );
        else if (secondPlanarLine && firstSweptFace)
          changed = TrySnapPlanarLineOpenEdgeEndpointForIxviTo(
            second, forward[next], false, firstEnd );

        if (!changed)
          continue;

        snapped++;
        if (trace)
          try {
            System.Console.Error.WriteLine( "[RoundEdges existing-chain] " + diagnosticName
              + " snapped planar transition connector gap="
              + gap.ToString( "G17" ) );
          } catch {
          }
      }

      return snapped;
    }

    /// <summary>
    /// Builds, without adding it to the shell, a Coons NURBS face across an ordered loop of three
    /// or four open edges. The loop needs a curved support face, must be small relative to the
    /// radius, and the surface must fit the loop edges closely. The existing edges become the
    /// face's boundary, with this face as their secondary face. Any rejection returns null and
    /// leaves the edges detached again.
    /// </summary>
    private static RalveLin.GeoObject.Face MakeOpenLoopTransitionFillFaceForIxviTo(
      Edge[] ordered,
      bool[] forward,
      double tolerance,
      double radius,
      string diagnosticName,
      bool trace )
    {
      RalveLin.GeoObject.Face RejectTransitionFill( string reason )
      {
        if (trace)
          try {
            System.Console.Error.WriteLine( "[RoundEdges existing-chain] " + diagnosticName
              + " transition fill rejected: " + reason );
          } catch {
          }
        return null;
      }

      if (ordered == null || forward == null || ordered.Length != forward.Length
        || (ordered.Length != 3 && ordered.Length != 4))
        return RejectTransitionFill( "invalid edge count" );

      RalveLin.GeoObject.Face patch = null;
      try {
        BoundingCube loopBounds = BoundingCube.EmptyBoundingCube;
        RalveLin.GeoObject.ICurve[] orientedCurves =
          new RalveLin.GeoObject.ICurve[ordered.Length];
        bool hasSweptFace = false;

        for (int i = 0; i < ordered.Length; ++i) {
          Edge edge = ordered[i];
          if (edge == null || edge.Curve3D == null || edge.PrimaryFace == null || edge.SecondaryFace != null)
            return RejectTransitionFill( "invalid open edge" );

          RalveLin.GeoObject.ISurface surface = edge.PrimaryFace.Surface;
          if (surface is RalveLin.GeoObject.NurbsSurface
            || surface is GeneralSweptCurve
            || surface is RalveLin.GeoObject.SurfaceOfLinearExtrusion
            || surface is RuledSurface)
            hasSweptFace = true;

          RalveLin.GeoObject.ICurve oriented = edge.Curve3D.Clone();
          if (oriented == null)
            return RejectTransitionFill( "curve clone failed" );
          if (!forward[i])
            oriented.Reverse();

          orientedCurves[i] = oriented;
          // The loop extent is estimated from three samples per curve: start, middle and end.
          loopBounds.MinMax( oriented.StartPoint );
          loopBounds.MinMax( oriented.PointAt( 0.5 ) );
          loopBounds.MinMax( oriented.EndPoint );
        }

        if (!hasSweptFace)
          return RejectTransitionFill( "no swept/fillet support face" );

        // For example, radius 1 and tolerance 1e-6 give max(4, 0.001) = 4 as the largest allowed
        // loop size.
        double maxTransitionExtent = System.Math.Max( radius * 4.0, tolerance * 1000.0 );
        if (!loopBounds.IsEmpty && loopBounds.Size > maxTransitionExtent)
          return RejectTransitionFill( "extent=" + loopBounds.Size.ToString( "G17" )
            + " limit=" + maxTransitionExtent.ToString( "G17" ) );

        int sampleCount = 17;
        RalveLin.GeoObject.NurbsSurface transitionSurface =
          MakeCoonsTransitionSurfaceForIxviTo( orientedCurves, sampleCount );
        if (transitionSurface == null)
          return RejectTransitionFill( "surface construction failed" );

        double maxSurfaceGap = MaxCurveSurfaceGapForIxviTo(
          transitionSurface, orientedCurves );
        // With tolerance 1e-6 the allowed boundary gap is max(0.02, 0.005) = 0.02.
        double maxAllowedSurfaceGap = System.Math.Max( 0.02, tolerance * 5000.0 );
        if (maxSurfaceGap > maxAllowedSurfaceGap)
          return RejectTransitionFill( "surface gap=" + maxSurfaceGap.ToString( "G17" )
            + " limit=" + maxAllowedSurfaceGap.ToString( "G17" ) );

        patch = RalveLin.GeoObject.Face.Construct();
        for (int i = 0; i < ordered.Length; ++i) {
          // The edge's own 3D curve is projected, and the pcurve is reversed when the edge is
          // walked backward, so that each pcurve runs in the loop direction.
          RalveLin.Curve2D.ICurve2D pcurve = transitionSurface.GetProjectedCurve(
            ordered[i].Curve3D, 0.0 );
          if (pcurve == null) {
            DetachRejectedLocalPatchForIxviTo( patch, ordered );
            return RejectTransitionFill( "projected pcurve failed" );
          }
          if (!forward[i])
            pcurve.Reverse();
          ordered[i].SetSecondary( patch, pcurve, forward[i] );
        }

        patch.Set( transitionSurface, ordered, null, false, true );
        RalveLin.GeoObject.Face targetFace = ordered[0].PrimaryFace;
        if (targetFace != null)
          patch.CopyAttributes( targetFace );
        // Unlike the ruled patch, a face that still fails after flipping its orientation is
        // rejected.
        if (!patch.CheckConsistency()) {
          patch.ReverseOrientation();
          if (!patch.CheckConsistency()) {
            DetachRejectedLocalPatchForIxviTo( patch, ordered );
            return RejectTransitionFill( "face consistency failed" );
          }
        }

        return patch;
      } catch (System.Exception transitionFillException) {
        if (patch != null)
          DetachRejectedLocalPatchForIxviTo( patch, ordered );
        return RejectTransitionFill( transitionFillException.GetType().Name
          + ": " + transitionFillException.Message );
      }
    }

    /// <summary>
    /// Fills small 3- or 4-edge holes left near fillet faces and returns how many faces were added.
    /// It works only when the shell has between 3 and 24 open edges. Each loop is reordered, its
    /// planar connectors are snapped, and a fill face is tried first in the loop's direction and
    /// then in the reverse. After any addition the shell is sewn and its caches refreshed. An
    /// exception stops the work and returns the count reached so far.
    /// </summary>
    private static int TryAddExistingFilletCornerTransitionFillFacesForIxviTo(
      RalveLin.GeoObject.Shell shell,
      double radius,
      double tolerance,
      string diagnosticName,
      bool trace )
    {
      if (shell == null || radius <= Precision.eps)
        return 0;

      int added = 0;
      try {
        Edge[] openEdges = shell.OpenEdges;
        if (openEdges == null || openEdges.Length < 3 || openEdges.Length > 24)
          return 0;

        // Endpoint matching scales with the radius but stays between Precision.eps·1000 and 0.5.
        // For example, radius 2 gives 0.2 and radius 10 gives 0.5.
        double endpointTolerance = System.Math.Max( Precision.eps * 1000.0,
          System.Math.Min( 0.5, radius * 0.1 ) );
        System.Collections.Generic.List<Edge[]> openEdgeLoops =
          CollectClosedOpenEdgeLoopsForIxviTo( openEdges, endpointTolerance );
        if (trace)
          try {
            System.Console.Error.WriteLine( "[RoundEdges existing-chain] " + diagnosticName
              + " transition fill loops=" + openEdgeLoops.Count.ToString()
              + " open=" + openEdges.Length.ToString() );
          } catch {
          }

        for (int loopIndex = 0; loopIndex < openEdgeLoops.Count; ++loopIndex) {
          Edge[] loopEdges = openEdgeLoops[loopIndex];
          if (loopEdges == null || loopEdges.Length < 3 || loopEdges.Length > 4)
            continue;

          Edge[] ordered;
          bool[] forward;
          // The collected loops are already in chain order but carry no direction flags, so
          // ordering is run again to get them.
          if (!TryOrderOpenEdgeLoopForIxviTo( loopEdges, endpointTolerance, out ordered, out forward ))
            continue;

          if (trace) {
            try {
              System.Console.Error.WriteLine( "[RoundEdges existing-chain] " + diagnosticName
                + " transition loop[" + loopIndex.ToString() + "] edges="
                + ordered.Length.ToString() );
              for (int i = 0; i < ordered.Length; ++i) {
                Edge edge = ordered[i];
                RalveLin.GeoObject.ICurve curve = edge == null ? null : edge.Curve3D;
                System.Console.Error.WriteLine( "[RoundEdges existing-chain]   loopEdge["
                  + i.ToString() + "] " + (curve == null ? "<no3d>" : curve.GetType().Name)
                  + " fwd=" + forward[i].ToString()
                  + " c0=" + (curve == null ? "<null>" : curve.StartPoint.ToString())
                  + " c1=" + (curve == null ? "<null>" : curve.EndPoint.ToString())
                  + " v0=" + (edge == null || edge.Vertex1 == null ? "<null>" : edge.Vertex1.Position.ToString())
                  + " v1=" + (edge == null || edge.Vertex2 == null ? "<null>" : edge.Vertex2.Position.ToString())
                  + " primary=" + (edge == null || edge.PrimaryFace == null || edge.PrimaryFace.Surface == null
                    ? "<null>" : edge.PrimaryFace.Surface.GetType().Name) );
              }
            } catch {
            }
          }

          SnapPlanarConnectorEndpointsInOpenLoopForIxviTo(
            ordered, forward, endpointTolerance, diagnosticName, trace );
          RalveLin.GeoObject.Face transitionFace =
            MakeOpenLoopTransitionFillFaceForIxviTo(
              ordered, forward, tolerance, radius, diagnosticName, trace );
          if (transitionFace == null) {
            // Example: [a,b,c] with [T,F,T] becomes [c,b,a] with [F,T,F]. This is the same loop
            // walked the other way, which swaps the Coons parameter roles and reverses the surface
            // normal.
            Edge[] flippedEdges = new Edge[ordered.Length];
            bool[] flippedForward = new bool[ordered.Length];
            for (int i = 0; i < ordered.Length; ++i) {
              int source = ordered.Length - 1 - i;
              flippedEdges[i] = ordered[source];
              flippedForward[i] = !forward[source];
            }
            transitionFace = MakeOpenLoopTransitionFillFaceForIxviTo(
              flippedEdges, flippedForward, tolerance, radius,
              diagnosticName, trace );
          }
          if (transitionFace == null)
            continue;

          shell.AddIntegratedFace( transitionFace, true );
          added++;
          if (trace)
            try {
              System.Console.Error.WriteLine( "[RoundEdges existing-chain] " + diagnosticName
                + " transition fill added edges=" + ordered.Length.ToString()
                + " face=" + IxviToFaceBrief( transitionFace ) );
            } catch {
            }
        }

        // Sewing and cache refresh run once after all loops, and only if some face was added.
        if (added > 0) {
          try { shell.TryConnectOpenEdges(); } catch { }
          try { shell.RecalcVertices(); } catch { }
          try { shell.ClearEdgeCache(); } catch { }
        }
      } catch {
      }

      return added;
    }

    /// <summary>
    /// Handles the case where exactly two open edges remain on different faces and lie on top of
    /// each other. Both ends must match in the same or the opposite direction, and five sample
    /// points must agree. Then existingEdge is replaced by sourceEdge in its face, so one edge
    /// object is shared by both faces. It returns true only when no open edges remain.
    /// </summary>
    private static bool TryShareTwoEndpointMatchedOpenEdgesForIxviTo(
      RalveLin.GeoObject.Shell shell,
      double tolerance,
      string diagnosticName )
    {
      if (shell == null)
        return false;

      try {
        Edge[] openEdges = shell.OpenEdges;
        if (openEdges == null || openEdges.Length != 2)
          return false;

        Edge sourceEdge = openEdges[0];
        Edge existingEdge = openEdges[1];
        if (sourceEdge == null || existingEdge == null
          || sourceEdge.PrimaryFace == null || existingEdge.PrimaryFace == null
          || sourceEdge.SecondaryFace != null || existingEdge.SecondaryFace != null
          || sourceEdge.Vertex1 == null || sourceEdge.Vertex2 == null
          || existingEdge.Vertex1 == null || existingEdge.Vertex2 == null)
          return false;
        // Two open edges of the same face are not merged here.
        if (object.ReferenceEquals( sourceEdge.PrimaryFace, existingEdge.PrimaryFace ))
          return false;

        GeoPoint sourceStart = sourceEdge.Vertex1.Position;
        GeoPoint sourceEnd = sourceEdge.Vertex2.Position;
        GeoPoint existingStart = existingEdge.Vertex1.Position;
        GeoPoint existingEnd = existingEdge.Vertex2.Position;
        // If both pairings hold, as for a very short edge, forward wins in the sampling below and
        // in the replacement.
        bool forward = (sourceStart | existingStart) <= tolerance
          && (sourceEnd | existingEnd) <= tolerance;
        bool reversed = (sourceStart | existingEnd) <= tolerance
          && (sourceEnd | existingStart) <= tolerance;
        if (!forward && !reversed)
          return false;

        double maxMidpointGap = 0.0;
        if (sourceEdge.Curve3D != null && existingEdge.Curve3D != null) {
          double[] parameters = new double[] { 0.0, 0.25, 0.5, 0.75, 1.0 };
          for (int i = 0; i < parameters.Length; ++i) {
            double sourceParameter = parameters[i];
            // For a reversed match the existing curve is sampled from the other end; for example,
            // source parameter 0.25 pairs with 0.75.
            double existingParameter = forward ? parameters[i] : 1.0 - parameters[i];
            GeoPoint sourcePoint = sourceEdge.Curve3D.PointAt( sourceParameter );
            GeoPoint existingPoint = existingEdge.Curve3D.PointAt( existingParameter );
            double gap = sourcePoint | existingPoint;
            if (gap > maxMidpointGap)
              maxMidpointGap = gap;
          }
        }
        // The allowed deviation is twice the tolerance, with a floor of Precision.eps·1000. If
        // either curve is missing, no samples are taken and this check passes.
        if (maxMidpointGap > System.Math.Max( tolerance * 2.0,
          Precision.eps * 1000.0 ))
          return false;

        RalveLin.GeoObject.Face patch = existingEdge.PrimaryFace;
        patch.ReplaceEdgeKnownDirection(
          existingEdge, sourceEdge, forward, false, System.Double.PositiveInfinity,
          false, null, true );
        IxviToEnsureOrientedSharedEdge( sourceEdge, patch );
        try { shell.RecalcVertices(); } catch { }
        try { shell.ClearEdgeCache(); } catch { }
        // Unlike the calls above, this query has no try of its own; if it throws, the outer catch
        // returns false.
        int remainingOpen = shell.OpenEdges.Length;
        if (remainingOpen == 0)
          return true;

        return false;
      } catch (System.Exception) {
        return false;
      }
    }

    /// <summary>
    /// Describes how a set of faces is stitched together. Faces are deduplicated, and for each edge
    /// the code counts how many distinct faces use it. An edge used by one face is open, by two or
    /// more is shared, and by more than two is also non-manifold. Faces joined through shared edges
    /// form components. Example: two faces with four edges each that share one edge give edgeRefs=7
    /// shared=1 open=6 comps=1 sizes=2.
    /// </summary>
    private static string IxviToExactSharedTopologyInfo(
      System.Collections.Generic.IEnumerable<RalveLin.GeoObject.Face> sourceFaces )
    {
      System.Collections.Generic.List<RalveLin.GeoObject.Face> faces =
        new System.Collections.Generic.List<RalveLin.GeoObject.Face>();
      if (sourceFaces != null) {
        foreach (RalveLin.GeoObject.Face face in sourceFaces) {
          if (face != null && !faces.Contains( face ))
            faces.Add( face );
        }
      }

      System.Collections.Generic.Dictionary<Edge, System.Collections.Generic.List<int>> edgeUse =
        new System.Collections.Generic.Dictionary<Edge, System.Collections.Generic.List<int>>();
      for (int faceIdx = 0; faceIdx < faces.Count; ++faceIdx) {
        System.Collections.Generic.HashSet<Edge> unique =
          new System.Collections.Generic.HashSet<Edge>();
        Edge[] edges = faces[faceIdx].AllEdges;
        if (edges == null)
          continue;
        for (int e = 0; e < edges.Length; ++e) {
          Edge edge = edges[e];
          // Each edge is counted once per face, so an edge that appears twice in a single face's
          // loops still counts as open.
          if (edge == null || !unique.Add( edge ))
            continue;
          System.Collections.Generic.List<int> faceIndices;
          if (!edgeUse.TryGetValue( edge, out faceIndices )) {
            faceIndices = new System.Collections.Generic.List<int>();
            edgeUse.Add( edge, faceIndices );
          }
          faceIndices.Add( faceIdx );
        }
      }

      System.Collections.Generic.List<System.Collections.Generic.HashSet<int>> adjacency =
        new System.Collections.Generic.List<System.Collections.Generic.HashSet<int>>(
          faces.Count );
      for (int i = 0; i < faces.Count; ++i)
        adjacency.Add( new System.Collections.Generic.HashSet<int>() );

      int sharedEdgeCount = 0;
      int openEdgeCount = 0;
      int nonManifoldCount = 0;
      foreach (System.Collections.Generic.List<int> faceIndices in edgeUse.Values) {
        if (faceIndices.Count == 1) {
          ++openEdgeCount;
          continue;
        }
        ++sharedEdgeCount;
        if (faceIndices.Count > 2)
          ++nonManifoldCount;
        // Every pair of faces using an edge is linked both ways in the adjacency sets.
        for (int i = 0; i < faceIndices.Count; ++i) {
          for (int j = i + 1; j < faceIndices.Count; ++j) {
            adjacency[faceIndices[i]].Add( faceIndices[j] );
            adjacency[faceIndices[j]].Add( faceIndices[i] );
          }
        }
      }

      System.Collections.Generic.List<int> componentSizes =
        new System.Collections.Generic.List<int>();
      bool[] visited = new bool[faces.Count];
      // Depth-first search with an explicit stack. Marking a face when it is pushed, not when it
      // is popped, keeps each face from being counted twice.
      for (int start = 0; start < faces.Count; ++start) {
        if (visited[start])
          continue;
        int size = 0;
        System.Collections.Generic.Stack<int> stack =
          new System.Collections.Generic.Stack<int>();
        stack.Push( start );
        visited[start] = true;
        while (stack.Count > 0) {
          int current = stack.Pop();
          ++size;
          foreach (int neighbor in adjacency[current]) {
            if (!visited[neighbor]) {
              visited[neighbor] = true;
              stack.Push( neighbor );
            }
          }
        }
        componentSizes.Add( size );
      }
      // Sorting and then reversing lists the component sizes largest first, for example "5,2,1".
      componentSizes.Sort();
      componentSizes.Reverse();
      string sizes = string.Join( ",", componentSizes );
      return "faces=" + faces.Count.ToString()
        + " edgeRefs=" + edgeUse.Count.ToString()
        + " shared=" + sharedEdgeCount.ToString()
        + " open=" + openEdgeCount.ToString()
        + " nonManifold=" + nonManifoldCount.ToString()
        + " comps=" + componentSizes.Count.ToString()
        + " sizes=" + sizes;
    }
}
}
