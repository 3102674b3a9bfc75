/*
 * Builds the boundary geometry for a tangent chamfer on a planar face, then turns that geometry
 * into replacement faces. TryOrderFaceBoundaryLoopContainingEdgesForIxviTo first orders the face's
 * boundary segments into a closed head-to-tail chain that starts at a selected edge, and returns
 * the set of selected edges. Later helpers walk that chain by index: selected segments are offset
 * inward (lines shifted sideways, arcs given a new radius), while the others keep a zero offset.
 * The resulting curves are joined into closed paths or matched into parallel bottom/mid/top lists.
 * Paths become planar faces, list pairs become ruled bands, and caps or junction faces fill the
 * gaps where selected and unselected neighbours meet. Other helpers copy the original shell's
 * faces, leaving out the top face and the faces across selected edges, and test whether a point
 * lies on a line or an arc.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.GeoObject;

namespace RalveLin
{
    public partial class BRepOperation : OctTree<BRepItem>
    {
        #region generalized tangent chamfer helpers

        /// <summary>
        /// Duplicate test used while collecting segments; a linear scan, so building a list through
        /// repeated calls costs quadratic time.
        /// </summary>
        private static bool SegmentAlreadyInSourceForIxviTo(Edge edge, IxviToGeneralTangentSegment candidate, List<IxviToGeneralTangentSegment> source)
        {
            // Null arguments count as already present, so the caller's continue skips them instead
            // of adding a broken segment.
            if (edge == null || candidate == null || source == null) return true;

            for (int i = 0; i < source.Count; ++i)
            {
                if (source[i] == null) continue;

                // Reference identity catches the same Edge object met twice, for example once in
                // OutlineEdges and again in AllEdges.
                if (object.ReferenceEquals(source[i].Edge, edge))
                    return true;

                // Catches a different Edge object whose segment SegmentsMatchForIxviToGeneral
                // treats as equal, so no boundary piece enters the chain twice.
                if (SegmentsMatchForIxviToGeneral(candidate, source[i]))
                    return true;
            }

            return false;
        }

        /// <summary>
        /// primary face の外周境界を使って、選択 edge を含む順序付きの閉チェーンを作る。
        /// 実際にオフセットするのは selectedSet に含まれる edge だけ。
        /// </summary>
        private static bool TryOrderFaceBoundaryLoopContainingEdgesForIxviTo(
            RalveLin.GeoObject.Face primaryFace,
            Edge[] selectedEdges,
            out List<IxviToGeneralTangentSegment> ordered,
            out HashSet<Edge> selectedSet)
        {
            // Both outs are assigned before any return, so on failure callers still get empty,
            // non-null collections.
            ordered = new List<IxviToGeneralTangentSegment>();
            selectedSet = new HashSet<Edge>();

            if (primaryFace == null || selectedEdges == null || selectedEdges.Length == 0)
                return false;

            // The raw non-null selection is kept as a fallback in case none of the selected edges
            // can be matched to a face segment.
            HashSet<Edge> selectedInput = new HashSet<Edge>();
            for (int i = 0; i < selectedEdges.Length; ++i)
            {
                if (selectedEdges[i] != null) selectedInput.Add(selectedEdges[i]);
            }

            List<IxviToGeneralTangentSegment> faceSegments = new List<IxviToGeneralTangentSegment>();
            // Any exception thrown while reading edges or building segments makes the whole
            // attempt return false.
            try
            {
                // Outline edges are collected first, so they come first in faceSegments; the
                // start-index search and the greedy chaining both prefer them.
                Edge[] outlineEdges = primaryFace.OutlineEdges;
                if (outlineEdges != null)
                {
                    for (int i = 0; i < outlineEdges.Length; ++i)
                    {
                        Edge e = outlineEdges[i];
                        IxviToGeneralTangentSegment seg;
                        if (e == null) continue;
                        if (!TryCreateGeneralSegmentForIxviTo(primaryFace, e, out seg)) continue;
                        if (SegmentAlreadyInSourceForIxviTo(e, seg, faceSegments)) continue;
                        faceSegments.Add(seg);
                    }
                }

                // OutlineEdges が不安定な場合の保険。
                Edge[] allFaceEdges = primaryFace.AllEdges;
                // The second pass over AllEdges adds only the edges the duplicate test has not
                // already seen from the outline pass.
                for (int i = 0; i < allFaceEdges.Length; ++i)
                {
                    Edge e = allFaceEdges[i];
                    IxviToGeneralTangentSegment seg;
                    if (e == null) continue;
                    if (!TryCreateGeneralSegmentForIxviTo(primaryFace, e, out seg)) continue;
                    if (SegmentAlreadyInSourceForIxviTo(e, seg, faceSegments)) continue;
                    faceSegments.Add(seg);
                }
            }
            catch
            {
                return false;
            }

            // A face with no usable segment cannot yield a loop.
            if (faceSegments.Count == 0)
                return false;

            // ユーザー選択から、faceSegments 内の同一 edge を再特定する。
            selectedSet.Clear();
            // The outer loop runs over segments, so selectedSet receives the segment's own Edge
            // instance even when the user picked a different object that
            // EdgeMatchesSegmentForOpenChamferIxviTo accepts; later lookups by seg.Edge then
            // succeed.
            for (int i = 0; i < faceSegments.Count; ++i)
            {
                for (int j = 0; j < selectedEdges.Length; ++j)
                {
                    if (selectedEdges[j] == null) continue;
                    if (EdgeMatchesSegmentForOpenChamferIxviTo(primaryFace, selectedEdges[j], faceSegments[i]))
                    {
                        selectedSet.Add(faceSegments[i].Edge);
                        break;
                    }
                }
            }

            // 保険。
            if (selectedSet.Count == 0)
                selectedSet = selectedInput;

            // The chain starts at the first segment, in faceSegments order, whose edge is
            // selected; without a selected segment there is nothing to offset.
            int startIndex = -1;
            for (int i = 0; i < faceSegments.Count; ++i)
            {
                if (selectedSet.Contains(faceSegments[i].Edge))
                {
                    startIndex = i;
                    break;
                }
            }
            if (startIndex < 0)
                return false;

            // Flags mark the segments already placed, so none is reused while the chain is
            // searched for a continuation.
            bool[] used = new bool[faceSegments.Count];

            // The starting segment keeps its stored direction, which fixes the direction of travel
            // for the whole chain.
            ordered.Add(CloneOrReverseGeneralSegmentForIxviTo(faceSegments[startIndex], false));
            used[startIndex] = true;

            // The count bound stops the loop after every segment is placed; the closure check
            // below can end it sooner, leaving segments that do not belong to this loop out of
            // ordered.
            while (ordered.Count < faceSegments.Count)
            {
                GeoPoint currentEnd = ordered[ordered.Count - 1].EndPoint;

                // チェーンが始点に戻ったら終了する。
                if (ordered.Count > 1 && SamePointForIxviToGeneral(currentEnd, ordered[0].StartPoint))
                    break;

                // Greedy search: the lowest unused index whose start or end touches currentEnd
                // wins. A segment that touches with its end is reversed, so the chain stays
                // head-to-tail.
                int bestIndex = -1;
                bool bestReverse = false;

                for (int i = 0; i < faceSegments.Count; ++i)
                {
                    if (used[i]) continue;

                    if (SamePointForIxviToGeneral(currentEnd, faceSegments[i].StartPoint))
                    {
                        bestIndex = i;
                        bestReverse = false;
                        break;
                    }

                    if (SamePointForIxviToGeneral(currentEnd, faceSegments[i].EndPoint))
                    {
                        bestIndex = i;
                        bestReverse = true;
                        break;
                    }
                }

                // A dead end means the boundary is not one connected loop through the start
                // segment; ordered is left partly filled.
                if (bestIndex < 0)
                    return false;

                ordered.Add(CloneOrReverseGeneralSegmentForIxviTo(faceSegments[bestIndex], bestReverse));
                used[bestIndex] = true;
            }

            // Final closure test. For a square with edges a→b, b→c, c→d and d→a, the loop stops
            // after 4 segments and the last end a equals the first start a, so the result is true.
            if (!SamePointForIxviToGeneral(ordered[ordered.Count - 1].EndPoint, ordered[0].StartPoint))
                return false;

            return true;
        }

        /// <summary>
        /// Moves a straight segment by translate and pushes both endpoints sideways by
        /// inwardOffset. Its length and direction do not change, so the ends are not trimmed to the
        /// neighbouring segments; that is why connectors or caps are needed later. Example:
        /// (0,0,0)-(10,0,0) with insidePoint (5,5,0), offset 2 and a zero translate gives
        /// (0,2,0)-(10,2,0).
        /// </summary>
        private static IxviToGeneratedCurve MakeGeneratedLineForIxviTo(
            Plane plane,
            IxviToGeneralTangentSegment seg,
            GeoVector translate,
            double inwardOffset,
            bool ccw,
            GeoPoint insidePoint)
        {
            // A zero inward direction, as from a degenerate segment, gives no curve.
            GeoVector inward = InwardForLineForIxviToGeneral(plane, seg.StartPoint, seg.EndPoint, ccw);
            if (inward.IsNullVector())
                return null;

            // 領域内部側ではなく領域外部側へ生成されていたら反転する。
            GeoPoint mid = new GeoPoint(
                (seg.StartPoint.x + seg.EndPoint.x) * 0.5,
                (seg.StartPoint.y + seg.EndPoint.y) * 0.5,
                (seg.StartPoint.z + seg.EndPoint.z) * 0.5);
            // If insidePoint lies on the midpoint, toInside is zero and the ccw-based direction is
            // used without correction.
            GeoVector toInside = insidePoint - mid;
            if (!toInside.IsNullVector() && Dot(toInside, inward) < 0.0)
                inward = -inward;

            // With inwardOffset 0 this is just a translated copy; callers use that for unselected
            // segments.
            GeoPoint sp = seg.StartPoint + translate + inwardOffset * inward;
            GeoPoint ep = seg.EndPoint + translate + inwardOffset * inward;

            IxviToGeneratedCurve result = new IxviToGeneratedCurve();
            result.Curve = Line.TwoPoints(sp, ep);
            result.StartPoint = sp;
            result.EndPoint = ep;
            return result;
        }

        /// <summary>
        /// Offsets an arc by changing its radius about the same, translated, center, so the result
        /// is concentric and covers the same angles. The sweep is chosen to pass through the mid
        /// angle, so the original direction of travel is kept.
        /// </summary>
        private static IxviToGeneratedCurve MakeGeneratedArcForIxviTo(
            Plane plane,
            IxviToGeneralTangentSegment seg,
            GeoVector translate,
            double inwardOffset,
            bool ccw,
            GeoPoint insidePoint)
        {
            double startAngle = Angle2DForIxviToGeneral(plane, seg.Center, seg.StartPoint);
            double endAngle = Angle2DForIxviToGeneral(plane, seg.Center, seg.EndPoint);
            double midAngle = Angle2DForIxviToGeneral(plane, seg.Center, seg.MidPoint);
            double sweep = GetSweepThroughMidForIxviToGeneral(startAngle, endAngle, midAngle);
            // The middle of the sweep, rather than the mid point's angle, is used as the sample
            // where the arc faces the interior.
            double angleForOffset = startAngle + sweep * 0.5;

            // Unit radial direction at the sample angle, written in the plane's own axes; midPoint
            // below is the point of the original arc there.
            GeoVector radialAtMid = Math.Cos(angleForOffset) * plane.DirectionX + Math.Sin(angleForOffset) * plane.DirectionY;
            if (radialAtMid.IsNullVector())
                return null;
            radialAtMid.Norm();

            GeoPoint midPoint = seg.Center + seg.Radius * radialAtMid;
            // Tangent along the direction of travel: normal × radial points counter-clockwise, so
            // it is flipped for a negative sweep.
            GeoVector radialTangent = plane.Normal ^ radialAtMid;
            if (sweep < 0.0)
                radialTangent = -radialTangent;

            if (radialTangent.IsNullVector())
                return null;
            radialTangent.Norm();

            // Left or right normal of travel, depending on ccw; it is used only when the
            // inside-point test below is degenerate.
            GeoVector badgeInward = ccw ? (plane.Normal ^ radialTangent) : (radialTangent ^ plane.Normal);
            if (badgeInward.IsNullVector())
                return null;
            badgeInward.Norm();

            // 中心方向と内部点方向が同じ側なら半径を縮め、逆側なら広げる。
            double newRadius = seg.Radius;
            GeoVector centerDirection = seg.Center - midPoint;
            GeoVector insideDirection = insidePoint - midPoint;

            if (!centerDirection.IsNullVector() && !insideDirection.IsNullVector())
            {
                centerDirection.Norm();
                insideDirection.Norm();

                if (Dot(insideDirection, centerDirection) >= 0.0)
                    newRadius = seg.Radius - inwardOffset;
                else
                    newRadius = seg.Radius + inwardOffset;
            }
            else if (Dot(badgeInward, seg.Center - midPoint) > 0.0)
            {
                newRadius = seg.Radius - inwardOffset;
            }
            else
            {
                newRadius = seg.Radius + inwardOffset;
            }

            // 半径が小さすぎる円弧は作らない。
            double minArcRadius = Math.Max(Precision.eps * 10000.0, seg.Radius * 0.05);
            if (newRadius <= minArcRadius)
                return null;

            // Only the center is translated; the offset changes just the radius.
            GeoPoint ecenter = seg.Center + translate;
            // The arc plane keeps the same axes as plane, so startAngle and sweep measured in
            // plane mean the same angles here.
            Plane pl = new Plane(ecenter, plane.DirectionX, plane.DirectionY);

            var ell = RalveLin.GeoObject.Ellipse.Construct();
            ell.SetArcPlaneCenterRadiusAngles(pl, ecenter, newRadius, startAngle, sweep);

            // The endpoints are computed directly from startAngle, sweep and the new radius, so
            // they agree with the angles given to SetArcPlaneCenterRadiusAngles.
            GeoVector sv = Math.Cos(startAngle) * plane.DirectionX + Math.Sin(startAngle) * plane.DirectionY;
            GeoVector evv = Math.Cos(startAngle + sweep) * plane.DirectionX + Math.Sin(startAngle + sweep) * plane.DirectionY;
            GeoPoint sp = ecenter + newRadius * sv;
            GeoPoint ep = ecenter + newRadius * evv;

            IxviToGeneratedCurve result = new IxviToGeneratedCurve();
            result.Curve = ell;
            result.StartPoint = sp;
            result.EndPoint = ep;
            return result;
        }

        /// <summary>
        /// Dispatches on the segment kind; a null segment gives null, which every caller treats as
        /// failure.
        /// </summary>
        private static IxviToGeneratedCurve MakeGeneratedSegmentForIxviTo(
            Plane plane,
            IxviToGeneralTangentSegment seg,
            GeoVector translate,
            double inwardOffset,
            bool ccw,
            GeoPoint insidePoint)
        {
            if (seg == null)
                return null;

            if (seg.IsArc)
                return MakeGeneratedArcForIxviTo(plane, seg, translate, inwardOffset, ccw, insidePoint);

            return MakeGeneratedLineForIxviTo(plane, seg, translate, inwardOffset, ccw, insidePoint);
        }

        /// <summary>
        /// Generates every loop segment in order, using selectedInwardOffset for selected segments
        /// and 0 for the rest, and joins them into one path. Offset pieces keep their original
        /// extents, so neighbours may not meet. With addConnectors, straight lines bridge those
        /// gaps, and a final line closes the path back to the first curve. Any segment that fails
        /// to generate makes the whole path null.
        /// </summary>
        private static RalveLin.GeoObject.Path MakeOpenChamferMixedBoundaryPathForIxviTo(
            Plane plane,
            List<IxviToGeneralTangentSegment> orderedFullLoop,
            HashSet<Edge> selectedSet,
            GeoVector translate,
            double selectedInwardOffset,
            bool ccw,
            bool addConnectors,
            GeoPoint insidePoint)
        {
            if (orderedFullLoop == null || orderedFullLoop.Count == 0 || selectedSet == null)
                return null;

            List<ICurve> curves = new List<ICurve>();
            IxviToGeneratedCurve previous = null;
            IxviToGeneratedCurve first = null;

            for (int i = 0; i < orderedFullLoop.Count; ++i)
            {
                IxviToGeneralTangentSegment seg = orderedFullLoop[i];
                bool isSelected = selectedSet.Contains(seg.Edge);
                // Example: a square loop with only the bottom edge (0,0)→(10,0) selected and
                // offset 2. The bottom becomes (0,2)→(10,2); the unchanged right edge starts at
                // (10,0), so a connector (10,2)→(10,0) is inserted between them.
                double off = isSelected ? selectedInwardOffset : 0.0;
                IxviToGeneratedCurve generated = MakeGeneratedSegmentForIxviTo(plane, seg, translate, off, ccw, insidePoint);
                if (generated == null)
                    return null;

                // Without connectors the gaps stay, and the path may not be closed; the face
                // builders below then reject it.
                if (previous != null && addConnectors && !SamePointForIxviToGeneral(previous.EndPoint, generated.StartPoint))
                    curves.Add(Line.TwoPoints(previous.EndPoint, generated.StartPoint));

                curves.Add(generated.Curve);
                if (first == null) first = generated;
                previous = generated;
            }

            if (previous != null && first != null && addConnectors && !SamePointForIxviToGeneral(previous.EndPoint, first.StartPoint))
                curves.Add(Line.TwoPoints(previous.EndPoint, first.StartPoint));

            var path = RalveLin.GeoObject.Path.Construct();
            path.Set(curves.ToArray());
            return path;
        }

        /// <summary>
        /// Makes a planar face with one outer border from a closed path. It finds the curves'
        /// common plane, projects each curve into that plane's 2D frame and builds an oriented
        /// border. Non-planar curves, a failed projection or any exception give null.
        /// </summary>
        private static RalveLin.GeoObject.Face MakePlanarFaceFromPathForIxviTo(RalveLin.GeoObject.Path path)
        {
            if (path == null || !path.IsClosed) return null;

            try
            {
                path.Flatten();
                ICurve[] curves = path.Curves;
                if (curves == null || curves.Length == 0) return null;

                Plane pl;
                if (!RalveLin.GeoObject.Curves.GetCommonPlane(curves, out pl))
                    return null;

                RalveLin.GeoObject.PlaneSurface ps = new RalveLin.GeoObject.PlaneSurface(pl);
                RalveLin.Curve2D.ICurve2D[] c2ds = new RalveLin.Curve2D.ICurve2D[curves.Length];
                for (int i = 0; i < curves.Length; ++i)
                {
                    c2ds[i] = curves[i].GetProjectedCurve(pl);
                    if (c2ds[i] == null) return null;
                }

                var border = RalveLin.Shapes.Border.FromOrientedList(c2ds);
                return RalveLin.GeoObject.Face.MakeFace(ps, new RalveLin.Shapes.SimpleShape(border));
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// Like the exact builder, but it projects into the source face's own surface instead of a
        /// newly fitted plane. The new outer border therefore shares coordinates with the source
        /// face's hole borders, which are cloned and kept as holes. The source face must be planar
        /// and have an Area.
        /// </summary>
        private static RalveLin.GeoObject.Face MakePlanarFaceFromPathPreservingHolesForIxviTo(
            RalveLin.GeoObject.Path path,
            RalveLin.GeoObject.Face sourcePlaneFace)
        {
            if (path == null || !path.IsClosed || sourcePlaneFace == null || sourcePlaneFace.Area == null || !(sourcePlaneFace.Surface is RalveLin.GeoObject.PlaneSurface))
                return null;

            try
            {
                path.Flatten();
                ICurve[] curves = path.Curves;
                if (curves == null || curves.Length == 0) return null;

                RalveLin.Curve2D.ICurve2D[] c2ds = new RalveLin.Curve2D.ICurve2D[curves.Length];
                for (int i = 0; i < curves.Length; ++i)
                {
                    // Projection onto the source surface with a tolerance argument of 0.0; a null
                    // projection for any curve aborts.
                    c2ds[i] = sourcePlaneFace.Surface.GetProjectedCurve(curves[i], 0.0);
                    if (c2ds[i] == null) return null;
                }

                RalveLin.Shapes.Border border = RalveLin.Shapes.Border.FromOrientedList(c2ds);
                if (border == null) return null;

                RalveLin.Shapes.Border[] sourceHoles = sourcePlaneFace.Area.Holes;
                RalveLin.Shapes.Border[] holes = new RalveLin.Shapes.Border[sourceHoles.Length];
                for (int h = 0; h < sourceHoles.Length; ++h)
                    holes[h] = sourceHoles[h].Clone();

                // The face is built on the surface's Clone() result together with the cloned
                // holes.
                return RalveLin.GeoObject.Face.MakeFace(sourcePlaneFace.Surface.Clone(), new RalveLin.Shapes.SimpleShape(border, holes));
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// Fallback that approximates the closed path by a polygon on its common plane. Ellipse
        /// curves are sampled at 17 parameters (16 chords) and other curves only at their two ends.
        /// Unlike the other two builders it does not call Flatten.
        /// </summary>
        private static RalveLin.GeoObject.Face MakePlanarFaceFromPathApproxForIxviTo(RalveLin.GeoObject.Path path)
        {
            if (path == null || !path.IsClosed) return null;

            try
            {
                ICurve[] curves = path.Curves;
                if (curves == null || curves.Length == 0) return null;

                Plane pl;
                if (!RalveLin.GeoObject.Curves.GetCommonPlane(curves, out pl))
                    return null;

                // 閉じた path を線分で近似して平面 face を作る。円弧は 16 分割する。
                List<GeoPoint> pts = new List<GeoPoint>();
                for (int i = 0; i < curves.Length; ++i)
                {
                    ICurve c = curves[i];
                    if (c == null) return null;

                    int steps = (c is RalveLin.GeoObject.Ellipse) ? 16 : 1;
                    for (int j = 0; j <= steps; ++j)
                    {
                        // For every curve after the first, the u=0 sample would repeat the
                        // previous curve's end point, so it is skipped; near-equal consecutive
                        // points are also dropped.
                        if (i > 0 && j == 0) continue;
                        double u = (double)j / (double)steps;
                        GeoPoint pt = c.PointAt(u);
                        if (pts.Count == 0 || !SamePointForIxviToGeneral(pts[pts.Count - 1], pt))
                            pts.Add(pt);
                    }
                }

                // Example: a line plus a closing semicircle gives 2 points from the line and 16
                // from the arc. The last arc point equals the first point and is removed, leaving
                // 17 vertices and 17 edges.
                if (pts.Count > 1 && SamePointForIxviToGeneral(pts[0], pts[pts.Count - 1]))
                    pts.RemoveAt(pts.Count - 1);

                if (pts.Count < 3) return null;

                var ps = new RalveLin.GeoObject.PlaneSurface(pl);
                RalveLin.Curve2D.ICurve2D[] c2ds = new RalveLin.Curve2D.ICurve2D[pts.Count];
                for (int i = 0; i < pts.Count; ++i)
                {
                    GeoPoint2D a = ps.PositionOf(pts[i]);
                    // The modulo wraps the last vertex back to the first, which closes the
                    // polygon.
                    GeoPoint2D b = ps.PositionOf(pts[(i + 1) % pts.Count]);
                    c2ds[i] = new RalveLin.Curve2D.Line2D(a, b);
                }

                var border = RalveLin.Shapes.Border.FromOrientedList(c2ds);
                var face = RalveLin.GeoObject.Face.MakeFace(ps, new RalveLin.Shapes.SimpleShape(border));
                return face;
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Appends clones of the shell's faces. Exceptions are swallowed, so after a failure part
        /// of the faces may already have been appended.
        /// </summary>
        private static void AddFacesFromShellForIxviTo(List<RalveLin.GeoObject.Face> faces, RalveLin.GeoObject.Shell shell)
        {
            if (faces == null || shell == null) return;
            try
            {
                var sf = shell.Faces;
                if (sf == null) return;
                for (int i = 0; i < sf.Length; ++i)
                {
                    var f = sf[i].Clone() as RalveLin.GeoObject.Face;
                    if (f != null) faces.Add(f);
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Builds a ruled surface between two curves, each wrapped in its own single-curve path
        /// from a clone. MakeRuledShell may return a shell or a single face; both cases are
        /// handled, and anything else returns false.
        /// </summary>
        private static bool AddRuledFaceBetweenCurvesForIxviTo(List<RalveLin.GeoObject.Face> faces, ICurve lowerCurve, ICurve upperCurve)
        {
            if (faces == null || lowerCurve == null || upperCurve == null) return false;

            try
            {
                var lower = RalveLin.GeoObject.Path.Construct();
                var upper = RalveLin.GeoObject.Path.Construct();
                lower.Set(new ICurve[] { lowerCurve.Clone() });
                upper.Set(new ICurve[] { upperCurve.Clone() });

                var made = RalveLin.GeoObject.Make3D.MakeRuledShell(lower, upper, null);
                var shell = made as RalveLin.GeoObject.Shell;
                if (shell != null)
                {
                    AddFacesFromShellForIxviTo(faces, shell);
                    // For a shell the result depends on the shell having faces, not on how many
                    // clones were actually appended.
                    return shell.Faces != null && shell.Faces.Length > 0;
                }

                var face = made as RalveLin.GeoObject.Face;
                if (face != null)
                {
                    var f = face.Clone() as RalveLin.GeoObject.Face;
                    if (f != null)
                    {
                        faces.Add(f);
                        return true;
                    }
                }
            }
            catch (Exception)
            {
            }

            return false;
        }

        /// <summary>
        /// Builds side bands along the whole loop. For each segment, a bottom curve is the segment
        /// translated by secondaryDist·inward3d with no in-plane offset. The top curve stays in
        /// place but is offset by primaryDist when selected. A ruled face joins each pair, so
        /// unselected segments also get a band. Example: with secondaryDist 3, the bottom copies
        /// lie 3·inward3d away from the originals.
        /// </summary>
        private static bool AddOpenPathBandFacesForIxviTo(
            List<RalveLin.GeoObject.Face> faces,
            Plane topPlane,
            List<IxviToGeneralTangentSegment> fullLoop,
            HashSet<Edge> selectedSet,
            GeoVector inward3d,
            double primaryDist,
            double secondaryDist,
            bool ccw,
            GeoPoint insidePoint)
        {
            if (faces == null || fullLoop == null || selectedSet == null) return false;

            List<IxviToGeneratedCurve> bottomCurves = new List<IxviToGeneratedCurve>();
            List<IxviToGeneratedCurve> topCurves = new List<IxviToGeneratedCurve>();

            for (int i = 0; i < fullLoop.Count; ++i)
            {
                IxviToGeneralTangentSegment seg = fullLoop[i];
                bool selected = selectedSet.Contains(seg.Edge);

                IxviToGeneratedCurve bottom = MakeGeneratedSegmentForIxviTo(
                    topPlane,
                    seg,
                    secondaryDist * inward3d,
                    0.0,
                    ccw,
                    insidePoint);

                IxviToGeneratedCurve top = MakeGeneratedSegmentForIxviTo(
                    topPlane,
                    seg,
                    GeoVector.NullVector,
                    selected ? primaryDist : 0.0,
                    ccw,
                    insidePoint);

                // A single failed curve aborts before any face is added.
                if (bottom == null || top == null) return false;

                bottomCurves.Add(bottom);
                topCurves.Add(top);
            }

            int faceCountBefore = faces.Count;

            for (int i = 0; i < fullLoop.Count; ++i)
            {
                IxviToGeneratedCurve lowerCurve = bottomCurves[i];
                IxviToGeneratedCurve upperCurve = topCurves[i];

                // A failed ruled face returns false, but faces added earlier in this loop stay in
                // the list.
                if (!AddRuledFaceBetweenCurvesForIxviTo(faces, lowerCurve.Curve, upperCurve.Curve))
                    return false;
            }

            return faces.Count > faceCountBefore;
        }

        /// <summary>
        /// True when face is the neighbour across any selected edge from primaryFace, compared by
        /// reference. Edges whose OtherFace throws are skipped.
        /// </summary>
        private static bool IsSelectedSideFaceForOpenChamferIxviTo(
            RalveLin.GeoObject.Face face,
            RalveLin.GeoObject.Face primaryFace,
            HashSet<Edge> selectedSet)
        {
            if (face == null || primaryFace == null || selectedSet == null) return false;

            foreach (Edge e in selectedSet)
            {
                if (e == null) continue;
                try
                {
                    RalveLin.GeoObject.Face o = e.OtherFace(primaryFace);
                    if (object.ReferenceEquals(o, face))
                        return true;
                }
                catch
                {
                }
            }

            return false;
        }

        private static bool IsSameTopPlaneFaceForOpenChamferIxviTo(
            RalveLin.GeoObject.Face face,
            RalveLin.GeoObject.Face primaryFace,
            Plane primaryPlane)
        {
            // primaryFace そのものだけでなく、primary と同じ高さ・同じ法線の
            // 平面 face も top 面として扱う。
            if (face == null || primaryFace == null) return false;
            if (object.ReferenceEquals(face, primaryFace)) return true;

            try
            {
                Plane p;
                // Non-planar faces are never treated as top faces.
                if (!TryGetPlane(face, out p))
                    return false;

                GeoVector n0 = p.Normal;
                GeoVector n1 = primaryPlane.Normal;
                if (n0.IsNullVector() || n1.IsNullVector()) return false;

                n0.Norm();
                n1.Norm();

                // Accepts normals pointing either way; |cos| ≥ 0.999999 allows an angle of about
                // 0.08°.
                double parallel = Math.Abs(Dot(n0, n1));
                if (parallel < 0.999999)
                    return false;

                // Because the planes are parallel, the distance of the face plane's origin from
                // the primary plane along the unit normal decides coincidence, with a tolerance of
                // max(eps·10000, 1e-7).
                double d = Math.Abs(Dot(p.Location - primaryPlane.Location, n1));
                double tol = Math.Max(Precision.eps * 10000.0, 1e-7);
                return d <= tol;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Copies clones of the original shell's faces for the open-chamfer rebuild, leaving out
        /// every face in the top plane and every face across a selected edge. An exception stops
        /// the copy silently, possibly partway through.
        /// </summary>
        private static void AddOriginalFacesExceptOpenChamferForIxviTo(
            List<RalveLin.GeoObject.Face> faces,
            RalveLin.GeoObject.Shell originalShell,
            RalveLin.GeoObject.Face primaryFace,
            Plane primaryPlane,
            HashSet<Edge> selectedSet)
        {
            if (faces == null || originalShell == null) return;

            try
            {
                var original = originalShell.Faces;
                if (original == null)
                    return;

                for (int i = 0; i < original.Length; ++i)
                {
                    var f = original[i];
                    if (f == null) continue;

                    // Skip the primary top face and faces lying in the same top plane.
                    if (IsSameTopPlaneFaceForOpenChamferIxviTo(f, primaryFace, primaryPlane))
                        continue;

                    // Skip old selected-side faces.
                    if (IsSelectedSideFaceForOpenChamferIxviTo(f, primaryFace, selectedSet))
                        continue;

                    var c = f.Clone() as RalveLin.GeoObject.Face;
                    if (c != null) faces.Add(c);
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Closed-chamfer variant: only primaryFace itself, by reference, and the selected-side
        /// faces are left out, so coplanar faces are kept. It has no try/catch, so exceptions reach
        /// the caller.
        /// </summary>
        private static void AddOriginalFacesExceptClosedChamferForIxviTo(
            List<RalveLin.GeoObject.Face> faces,
            RalveLin.GeoObject.Shell originalShell,
            RalveLin.GeoObject.Face primaryFace,
            HashSet<Edge> selectedSet)
        {
            if (faces == null || originalShell == null || primaryFace == null) return;

            var original = originalShell.Faces;
            if (original == null)
                return;

            for (int i = 0; i < original.Length; ++i)
            {
                var f = original[i];
                if (f == null) continue;
                if (object.ReferenceEquals(f, primaryFace)) continue;
                if (IsSelectedSideFaceForOpenChamferIxviTo(f, primaryFace, selectedSet)) continue;

                var c = f.Clone() as RalveLin.GeoObject.Face;
                if (c != null) faces.Add(c);
            }
        }

        /// <summary>
        /// Closes the step between mid and top curves wherever selection changes between
        /// neighbours, including the wrap from the last segment to the first. It builds a triangle
        /// when the mid curves meet and a quadrilateral otherwise. Example: with 4 segments and
        /// only index 1 selected, caps are built for the pairs (0,1) and (1,2) only. The lists must
        /// be parallel to fullLoop.
        /// </summary>
        private static bool AddOpenPathTransitionCapsForPreserveFacesIxviTo(
            List<RalveLin.GeoObject.Face> faces,
            List<IxviToGeneratedCurve> midCurves,
            List<IxviToGeneratedCurve> topCurves,
            List<IxviToGeneralTangentSegment> fullLoop,
            HashSet<Edge> selectedSet)
        {
            if (faces == null || midCurves == null || topCurves == null || fullLoop == null || selectedSet == null)
                return false;

            if (midCurves.Count != fullLoop.Count || topCurves.Count != fullLoop.Count)
                return false;

            for (int i = 0; i < fullLoop.Count; ++i)
            {
                int next = (i + 1) % fullLoop.Count;
                bool selected = selectedSet.Contains(fullLoop[i].Edge);
                bool nextSelected = selectedSet.Contains(fullLoop[next].Edge);
                if (selected == nextSelected) continue;

                GeoPoint midEnd = midCurves[i].EndPoint;
                GeoPoint midNextStart = midCurves[next].StartPoint;
                GeoPoint topEnd = topCurves[i].EndPoint;
                GeoPoint topNextStart = topCurves[next].StartPoint;

                RalveLin.GeoObject.Face cap;
                if (SamePointForIxviToGeneral(midEnd, midNextStart))
                    cap = MakePlaneFaceFromPoints(new GeoPoint[] { midEnd, topEnd, topNextStart });
                else
                    cap = MakePlaneFaceFromPoints(new GeoPoint[] { midEnd, topEnd, topNextStart, midNextStart });

                // A failed cap returns false, and caps added earlier stay in faces.
                if (cap == null)
                    return false;

                faces.Add(cap);
            }

            return true;
        }

        /// <summary>
        /// Fills the junction between neighbouring segments when at least one of them is selected.
        /// Nothing is needed if both the mid and top ends meet. If only the mid ends meet, a
        /// triangle is built, trying the opposite winding when the first fails. Otherwise a ruled
        /// face joins the mid gap line to the top gap line.
        /// </summary>
        private static bool AddOpenPathJunctionFacesForRebuildAllSidesIxviTo(
            List<RalveLin.GeoObject.Face> faces,
            List<IxviToGeneratedCurve> bottomCurves,
            List<IxviToGeneratedCurve> midCurves,
            List<IxviToGeneratedCurve> topCurves,
            List<IxviToGeneralTangentSegment> fullLoop,
            HashSet<Edge> selectedSet)
        {
            if (faces == null || bottomCurves == null || midCurves == null || topCurves == null || fullLoop == null || selectedSet == null)
                return false;

            if (bottomCurves.Count != fullLoop.Count || midCurves.Count != fullLoop.Count || topCurves.Count != fullLoop.Count)
                return false;

            for (int i = 0; i < fullLoop.Count; ++i)
            {
                int next = (i + 1) % fullLoop.Count;
                bool selected = selectedSet.Contains(fullLoop[i].Edge);
                bool nextSelected = selectedSet.Contains(fullLoop[next].Edge);
                if (!selected && !nextSelected) continue;

                GeoPoint midEnd = midCurves[i].EndPoint;
                GeoPoint midNextStart = midCurves[next].StartPoint;
                GeoPoint topEnd = topCurves[i].EndPoint;
                GeoPoint topNextStart = topCurves[next].StartPoint;

                bool midJoined = SamePointForIxviToGeneral(midEnd, midNextStart);
                bool topJoined = SamePointForIxviToGeneral(topEnd, topNextStart);
                if (midJoined && topJoined) continue;

                if (midJoined)
                {
                    RalveLin.GeoObject.Face tri = MakePlaneFaceFromPoints(new GeoPoint[] { midEnd, topEnd, topNextStart });
                    if (tri == null)
                        tri = MakePlaneFaceFromPoints(new GeoPoint[] { midEnd, topNextStart, topEnd });
                    if (tri == null)
                        return false;

                    faces.Add(tri);
                }
                else
                {
                    Line lowerLine = Line.TwoPoints(midEnd, midNextStart);
                    Line upperLine = Line.TwoPoints(topEnd, topNextStart);
                    if (!AddRuledFaceBetweenCurvesForIxviTo(faces, lowerLine, upperLine))
                        return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Rebuilds a segment's curve between given endpoints, such as trimmed intersection points.
        /// Lines are simply drawn through them. Arcs keep seg.Center and the direction through
        /// seg's mid angle, with the radius averaged from the two endpoint distances. Example:
        /// distances 10 and 10.02 give radius 10.01. The returned StartPoint and EndPoint are the
        /// inputs, not the arc's computed ends.
        /// </summary>
        private static IxviToGeneratedCurve MakeTrimmedGeneratedCurveForIxviTo(
            Plane plane,
            IxviToGeneralTangentSegment seg,
            GeoPoint startPoint,
            GeoPoint endPoint)
        {
            if (seg == null)
                return null;

            try
            {
                IxviToGeneratedCurve result;
                if (!seg.IsArc)
                {
                    result = new IxviToGeneratedCurve();
                    result.Curve = Line.TwoPoints(startPoint, endPoint);
                    result.StartPoint = startPoint;
                    result.EndPoint = endPoint;
                    return result;
                }

                GeoVector toStart = startPoint - seg.Center;
                GeoVector toEnd = endPoint - seg.Center;
                // An endpoint on the center has no defined angle, so no arc can be built.
                if (toStart.IsNullVector() || toEnd.IsNullVector())
                    return null;

                double startAngle = Angle2DForIxviToGeneral(plane, seg.Center, startPoint);
                double endAngle = Angle2DForIxviToGeneral(plane, seg.Center, endPoint);
                double midAngle = Angle2DForIxviToGeneral(plane, seg.Center, seg.MidPoint);
                double sweep = GetSweepThroughMidForIxviToGeneral(startAngle, endAngle, midAngle);
                double radius = (toStart.Length + toEnd.Length) * 0.5;
                if (radius <= Precision.eps)
                    return null;

                Plane pl = new Plane(seg.Center, plane.DirectionX, plane.DirectionY);
                var ell = RalveLin.GeoObject.Ellipse.Construct();
                ell.SetArcPlaneCenterRadiusAngles(pl, seg.Center, radius, startAngle, sweep);

                result = new IxviToGeneratedCurve();
                result.Curve = ell;
                result.StartPoint = startPoint;
                result.EndPoint = endPoint;
                return result;
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// Projects p onto the segment. The parameter t must lie within [0,1] with a 1e-7 slack,
        /// and the distance from p to its foot point must be at most max(eps·10000, length·1e-7).
        /// Example: a=(0,0,0), b=(10,0,0) and p=(5,1e-9,0) give t=0.5 and distance 1e-9, which is
        /// within tolerance, so the result is true.
        /// </summary>
        private static bool PointOnLineSegmentForOpenPath29NoForcedTrimIxviTo(GeoPoint p, GeoPoint a, GeoPoint b)
        {
            try
            {
                GeoVector dir = b - a;
                double lenSq = Dot(dir, dir);
                // A zero-length segment reduces to a same-point test against a.
                if (lenSq <= Precision.eps * Precision.eps)
                    return SamePointForIxviToGeneral(p, a);

                GeoVector toP = p - a;
                double t = Dot(toP, dir) / lenSq;
                if (t < -1e-7 || t > 1.0000001)
                    return false;

                GeoPoint foot = a + t * dir;
                double dist = DistanceForIxviToGeneral(p, foot);
                double tol = Math.Max(Precision.eps * 10000.0, Math.Sqrt(lenSq) * 1e-7);
                return dist <= tol;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Checks first that p is at the arc's radius, within max(eps·10000, radius·1e-7), and then
        /// that its angle falls inside the arc's sweep, measured from the start in the sweep's
        /// direction.
        /// </summary>
        private static bool PointOnArcForOpenPath29NoForcedTrimIxviTo(Plane plane, IxviToGeneralTangentSegment seg, GeoPoint p)
        {
            if (seg == null || !seg.IsArc)
                return false;

            try
            {
                double dist = DistanceForIxviToGeneral(seg.Center, p);
                double tol = Math.Max(Precision.eps * 10000.0, seg.Radius * 1e-7);
                if (Math.Abs(dist - seg.Radius) > tol)
                    return false;

                double startAngle = Angle2DForIxviToGeneral(plane, seg.Center, seg.StartPoint);
                double endAngle = Angle2DForIxviToGeneral(plane, seg.Center, seg.EndPoint);
                double midAngle = Angle2DForIxviToGeneral(plane, seg.Center, seg.MidPoint);
                double pointAngle = Angle2DForIxviToGeneral(plane, seg.Center, p);
                double sweep = GetSweepThroughMidForIxviToGeneral(startAngle, endAngle, midAngle);

                // For a positive sweep the angle is measured counter-clockwise from the start. If
                // NormalizeAngle2PiForIxviToGeneral wraps into [0, 2π), then with start 0 and
                // sweep π/2 a point at π/4 passes, while one at -π/4 becomes 7π/4 and fails.
                if (sweep >= 0.0)
                {
                    double fromStart = NormalizeAngle2PiForIxviToGeneral(pointAngle - startAngle);
                    double span = NormalizeAngle2PiForIxviToGeneral(sweep);
                    return fromStart <= span + 1e-7;
                }

                // For a negative sweep both differences are negated, so the test measures
                // clockwise from the start.
                double fromStartNeg = NormalizeAngle2PiForIxviToGeneral(startAngle - pointAngle);
                double spanNeg = NormalizeAngle2PiForIxviToGeneral(-sweep);
                return fromStartNeg <= spanNeg + 1e-7;
            }
            catch
            {
                return false;
            }
        }

        #endregion
    }
}
