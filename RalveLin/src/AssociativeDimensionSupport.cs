/*
 * Links paper-space dimensions to model edges and later rebuilds each dimension's geometry from
 * the current state of those edges. On creation, the model's edges are gathered and projected onto
 * the view's projection plane. The dimension points are then mapped back into that unscaled
 * projection space and matched against the projected curves, and the edge drawing ids, anchor
 * modes and offsets are kept in AssociativeDimensionData. On update, those ids are resolved
 * through a lookup from BuildEdgeLookup, the curves are projected again, and the results are
 * mapped to paper through the placement factor and offsets (paper = factor * unscaled + offset)
 * and passed to Dimension.ApplyAssociativeGeometry. Both paths reject perspective projections, and
 * an update only runs when the stored view id equals the patch's.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.Attribute;
using RalveLin.Curve2D;
using RalveLin.GeoObject;

namespace RalveLin
{
    /// <summary>
    /// Links dimensions in paper space to the 3D model edges they were measured on,
    /// so that they can follow changes of the model.
    /// </summary>
    internal static class AssociativeDimensionSupport
    {
        internal const string PickedCircularSourceKey = "RalveLin.Dimension.PickedCircularSource";
        /// <summary>
        /// Binds a radius or diameter dimension to one picked drawing id rather than searching all
        /// edges. The candidate list still goes through TryCreateCircular with a fixed tolerance of
        /// 0.00001, so center and radius must still agree within about 0.00004 on paper.
        /// </summary>
        internal static bool TryCreatePickedCircular(
            LayoutPatch patch,
            Dimension dimension,
            Guid edgeId,
            out AssociativeDimensionData data)
        {
            data = null;
            if (patch?.Projection == null || patch.Projection.IsPerspective
                || (dimension.DimType != Dimension.EDimType.DimRadius
                    && dimension.DimType != Dimension.EDimType.DimDiameter))
            {
                return false;
            }
            // Take(2) is enough to tell no match, one match and several matches apart without
            // scanning every remaining edge that has the same id.
            var edges = EnumerateEdges(patch.Model)
                .Where(e => e.DrawingId == edgeId)
                .Take(2)
                .ToArray();
            // When no model edge carries the id, a silhouette contour is tried; exactly one must
            // match, as with edges, since Take(2) only detects ambiguity.
            if (edges.Length == 0)
            {
                var contours = patch.GetCircularDimensionContours()
                    .Where(s => s.GetDrawingId(false) == edgeId)
                    .Take(2)
                    .ToArray();
                if (contours.Length != 1) return false;
                try
                {
                    // A contour candidate has Silhouette set and Edge null, which makes
                    // TryCreateCircular write a Silhouette-mode anchor keyed by the contour's id.
                    // Any exception from projection or matching turns into false.
                    return TryCreateCircular(patch, dimension, new List<ProjectedEdge>
                    {
                        new ProjectedEdge
                        {
                            Silhouette = contours[0],
                            Curve = contours[0].Curve.GetProjectedCurve(
                                patch.Projection.ProjectionPlane)
                        }
                    }, 0.00001, out data);
                }
                catch { return false; }
            }
            // A hidden edge or one on an invisible layer is not offered for picking.
            if (edges.Length != 1 || patch.IsDrawingEdgeHidden(
                    edges[0].Curve3D as IGeoObject))
            {
                return false;
            }
            // An edge whose layer cannot be resolved skips the visibility check and stays
            // pickable.
            var edgeLayer = LayerAttributeResolver.FindEffectiveLayer(
                edges[0].Curve3D as IGeoObject);
            if (edgeLayer != null && !patch.IsLayerVisible(edgeLayer))
            {
                return false;
            }
            ICurve2D curve;
            try
            {
                // Projection can throw for curves that do not project cleanly; that is treated as
                // no association rather than passed on to the caller.
                curve = edges[0].Curve3D.GetProjectedCurve(
                    patch.Projection.ProjectionPlane);
            }
            catch { return false; }
            return TryCreateCircular(patch, dimension, new List<ProjectedEdge>
            {
                new ProjectedEdge { Edge = edges[0], Curve = curve }
            }, 0.00001, out data);
        }

        /// <summary>
        /// General entry point for binding an existing dimension. It requires a drawing view id and
        /// a parallel projection, and it projects every model edge once so the kind-specific
        /// matchers share the same list. paperTolerance is measured in paper units.
        /// </summary>
        internal static bool TryCreate(
            LayoutPatch patch,
            Dimension dimension,
            double paperTolerance,
            out AssociativeDimensionData data)
        {
            data = null;
            if (patch == null || dimension == null || patch.Model == null
                || patch.Projection == null)
            {
                return false;
            }
            // Stored data carries DrawingViewId, and Update compares it with the patch's id, so a
            // patch without an id cannot be matched again later.
            if (patch.DrawingViewId == Guid.Empty || patch.Projection.IsPerspective)
            {
                return false;
            }

            var edges = GetProjectedEdges(patch);
            if (edges.Count == 0)
            {
                return false;
            }
            // A zero or negative paper tolerance is raised to 0.00001.
            double tolerance = Math.Max(paperTolerance, 0.00001);

            // Points, linear and parallel dimensions share the linear path; any type not listed
            // here yields false.
            switch (dimension.DimType)
            {
            case Dimension.EDimType.DimPoints:
            case Dimension.EDimType.DimLinear:
            case Dimension.EDimType.DimParallel:
                return TryCreateLinear(patch, dimension, edges, tolerance, out data);
            case Dimension.EDimType.DimRadius:
            case Dimension.EDimType.DimDiameter:
                return TryCreateCircular(patch, dimension, edges, tolerance, out data);
            case Dimension.EDimType.DimAngle:
                return TryCreateAngular(patch, dimension, edges, tolerance, out data);
            default:
                return false;
            }
        }

        /// <summary>
        /// Rebuilds a dimension from its stored associative data. edgeLookup maps drawing ids to
        /// current edges, as built by BuildEdgeLookup, and undoNecessary is passed through to
        /// ApplyAssociativeGeometry. False means an anchor could not be resolved or did not fit,
        /// and ApplyAssociativeGeometry is not called.
        /// </summary>
        internal static bool Update(
            LayoutPatch patch,
            Dimension dimension,
            IReadOnlyDictionary<Guid, Edge> edgeLookup,
            bool undoNecessary = true)
        {
            AssociativeDimensionData data = dimension?.AssociativeDimension;
            if (patch == null || dimension == null || data == null
                || patch.Projection == null || edgeLookup == null)
            {
                return false;
            }
            // Data made for another drawing view is not applied here.
            if (data.DrawingViewId != patch.DrawingViewId || patch.Projection.IsPerspective)
            {
                return false;
            }

            // Kind selects the update routine that matches the creator which wrote the data, so
            // each routine can rely on the anchor count that creator produced.
            switch (data.Kind)
            {
            case AssociativeDimensionKind.Linear:
                return UpdateLinear(patch, dimension, data, edgeLookup, undoNecessary);
            case AssociativeDimensionKind.Circular:
                return UpdateCircular(patch, dimension, data, edgeLookup, undoNecessary);
            case AssociativeDimensionKind.Angular:
                return UpdateAngular(patch, dimension, data, edgeLookup, undoNecessary);
            default:
                return false;
            }
        }

        /// <summary>
        /// Edges with an empty drawing id are skipped. Anchors are created with ids from
        /// EnsureDrawingId or GetDrawingId(true), and those ids are the keys Update looks up here.
        /// </summary>
        internal static Dictionary<Guid, Edge> BuildEdgeLookup(Model model)
        {
            var result = new Dictionary<Guid, Edge>();
            foreach (var edge in EnumerateEdges(model))
            {
                if (edge.DrawingId != Guid.Empty)
                {
                    // Later edges with the same drawing id overwrite earlier ones.
                    result[edge.DrawingId] = edge;
                }
            }
            return result;
        }

        /// <summary>
        /// The result is a HashSet, so its order is not defined. Where callers keep the first of
        /// several equally good candidates, the choice follows this set's enumeration order.
        /// </summary>
        internal static IEnumerable<Edge> EnumerateEdges(Model model)
        {
            // A set, because the same edge can be reached through several faces or shells.
            var edges = new HashSet<Edge>();
            if (model != null)
            {
                // Only the model's top-level objects are visited here; CollectEdges handles the
                // descent.
                foreach (IGeoObject geoObject in model)
                {
                    CollectEdges(geoObject, edges);
                }
            }
            return edges;
        }

        /// <summary>
        /// Adds every non-null edge of a solid, shell or face to the shared set. For other objects,
        /// it recurses into the children.
        /// </summary>
        private static void CollectEdges(IGeoObject geoObject, HashSet<Edge> edges)
        {
            if (geoObject == null) return;
            // Solids, shells and faces stop the descent; only other objects are searched through
            // their children.
            var solid = geoObject as Solid;
            if (solid != null)
            {
                foreach (var edge in solid.Edges)
                {
                    if (edge != null) edges.Add(edge);
                }
                return;
            }
            var shell = geoObject as Shell;
            if (shell != null)
            {
                foreach (var edge in shell.Edges)
                {
                    if (edge != null) edges.Add(edge);
                }
                return;
            }
            var face = geoObject as Face;
            if (face != null)
            {
                foreach (var edge in face.AllEdges)
                {
                    if (edge != null) edges.Add(edge);
                }
                return;
            }
            // Objects without children, such as plain curves, contribute no edges.
            if (!geoObject.HasChildren()) return;
            for (int i = 0; i < geoObject.NumChildren; ++i)
            {
                CollectEdges(geoObject.Child(i), edges);
            }
        }

        /// <summary>
        /// Projects every model edge onto the view's projection plane, without paper scaling. Edges
        /// without a 3D curve, edges whose projection throws, and null projections are dropped
        /// without a signal, so the list can be shorter than the edge set.
        /// </summary>
        private static List<ProjectedEdge> GetProjectedEdges(LayoutPatch patch)
        {
            var projectedEdges = new List<ProjectedEdge>();
            foreach (var edge in EnumerateEdges(patch.Model))
            {
                ICurve curve = edge.Curve3D;
                if (curve == null)
                {
                    continue;
                }

                ICurve2D projected;
                try
                {
                    projected = curve.GetProjectedCurve(patch.Projection.ProjectionPlane);
                }
                catch
                {
                    continue;
                }
                if (projected != null)
                {
                    projectedEdges.Add(new ProjectedEdge { Edge = edge, Curve = projected });
                }
            }
            return projectedEdges;
        }

        /// <summary>
        /// Every dimension point must match an edge within tolerance; a single miss aborts the
        /// whole association. Anchors keep the dimension's point order, which UpdateLinear relies
        /// on for its first-to-last direction.
        /// </summary>
        private static bool TryCreateLinear(
            LayoutPatch patch,
            Dimension dimension,
            List<ProjectedEdge> edges,
            double tolerance,
            out AssociativeDimensionData data)
        {
            data = null;
            if (dimension.PointCount < 2)
            {
                return false;
            }

            var anchors = new AssociativeDimensionAnchor[dimension.PointCount];
            for (int i = 0; i < anchors.Length; ++i)
            {
                if (!TryMatchPoint(patch, edges, dimension.GetPoint(i), tolerance,
                        false, out anchors[i]))
                {
                    return false;
                }
            }

            // The reference offset is stored relative to the average of the points. For example,
            // points (0,0) and (10,0) with DimLineRef (5,8) give center (5,0) and offset (0,8). If
            // the anchors later resolve to (0,2) and (20,2), the new reference becomes (10,10).
            GeoPoint currentCenter = AverageDimensionPoints(dimension);
            GeoVector currentDirection = dimension.DimLineDirection;
            // Mode 0 fixes the dimension line to the X axis and 1 to the Y axis when the current
            // direction is within about 2.6 degrees of them; 2 follows the anchor points on
            // update.
            int directionMode = 2;
            if (!currentDirection.IsNullVector())
            {
                currentDirection.Norm();
                if (Math.Abs(currentDirection * GeoVector.XAxis) > 0.999)
                {
                    directionMode = 0;
                }
                else if (Math.Abs(currentDirection * GeoVector.YAxis) > 0.999)
                {
                    directionMode = 1;
                }
            }

            // UpdateLinear passes a factor recomputed from the patch to ApplyAssociativeGeometry
            // instead of reading this stored value.
            data = new AssociativeDimensionData
            {
                DrawingViewId = patch.DrawingViewId,
                Kind = AssociativeDimensionKind.Linear,
                Anchors = anchors,
                ReferenceOffset = dimension.DimLineRef - currentCenter,
                LinearDirectionMode = directionMode,
                MeasurementScaleFactor = MeasurementScaleFactor(patch)
            };
            return true;
        }

        /// <summary>
        /// Chooses the projected circle whose paper center lies closest to the dimension's first
        /// point and whose paper radius comes closest to Radius, then stores how far the leader end
        /// reaches beyond that radius.
        /// </summary>
        private static bool TryCreateCircular(
            LayoutPatch patch,
            Dimension dimension,
            List<ProjectedEdge> edges,
            double tolerance,
            out AssociativeDimensionData data)
        {
            data = null;
            if (dimension.PointCount < 1)
            {
                return false;
            }

            var measuredPaperPoint = new GeoPoint2D(
                dimension.GetPoint(0).x, dimension.GetPoint(0).y);
            ProjectedEdge edge = null;
            GeoPoint2D center = GeoPoint2D.Origin;
            double projectedRadius = 0.0;
            double bestError = double.MaxValue;
            foreach (var candidate in edges)
            {
                GeoPoint2D candidateCenter;
                double candidateRadius;
                if (!TryGetCircularData(candidate.Curve, out candidateCenter, out candidateRadius))
                {
                    continue;
                }
                // Candidates are converted to paper before they are compared, because the
                // dimension's points and Radius are paper values.
                candidateCenter = ToPaper(patch, candidateCenter);
                candidateRadius *= PlacementFactor(patch);

                // Error sums the paper distance between the projected center and the dimension's
                // first point with the radius difference, so both center and size must agree for a
                // candidate to win.
                double error = candidateCenter | measuredPaperPoint;
                // For example, a center 0.00001 away and a radius 0.00002 off give an error of
                // 0.00003. That is within the default bound of 0.00004, so the candidate is
                // accepted.
                error += Math.Abs(candidateRadius - dimension.Radius);
                if (error < bestError)
                {
                    edge = candidate;
                    center = candidateCenter;
                    projectedRadius = candidateRadius;
                    bestError = error;
                }
            }
            // The acceptance bound uses the smaller of the caller's tolerance and 0.00001, so a
            // looser paper tolerance never widens circular matching; the radius term only matters
            // for very large circles, e.g. radius 100000 gives 0.0001 against 0.00004.
            double maxError = Math.Max(Math.Min(tolerance, 0.00001) * 4.0,
                projectedRadius * 1.0e-9);
            if (edge == null || bestError > maxError)
            {
                return false;
            }

            // If the stored leader endpoint is exactly the circle center the pick
            // direction is undefined. Fall back only in that exceptional case.
            GeoVector referenceDirection = dimension.DimLineRef - new GeoPoint(center);
            // The length is taken before normalizing. Storing it minus the radius means that a
            // radius of 10 with DimLineRef 13 away gives ReferenceExtra 3, and a value of -4 means
            // the leader ends inside the circle.
            double referenceExtra = referenceDirection.Length;
            if (referenceDirection.IsNullVector())
            {
                referenceDirection = GeoVector.XAxis;
            }
            else
            {
                referenceDirection.Norm();
            }

            // UpdateCircular reads only EdgeId and Mode of this anchor, so the Parameter of 0 has
            // no effect there.
            data = new AssociativeDimensionData
            {
                DrawingViewId = patch.DrawingViewId,
                Kind = AssociativeDimensionKind.Circular,
                Anchors = new[]
                {
                    edge.Silhouette == null
                        ? MakeAnchor(edge.Edge, 0.0, AssociativeAnchorMode.Parameter)
                        : new AssociativeDimensionAnchor
                        {
                            EdgeId = edge.Silhouette.GetDrawingId(true),
                            Mode = AssociativeAnchorMode.Silhouette
                        }
                },
                ReferenceDirection = referenceDirection,
                ReferenceExtra = referenceExtra - projectedRadius,
                MeasurementScaleFactor = MeasurementScaleFactor(patch)
            };
            return true;
        }

        /// <summary>
        /// Point 0 is the angle vertex, and points 1 and 2 lie on the legs. Only the legs are
        /// anchored; on update the vertex is recomputed as the intersection of their lines. The
        /// measurement scale stays 1 because angles do not change with paper scale.
        /// </summary>
        private static bool TryCreateAngular(
            LayoutPatch patch,
            Dimension dimension,
            List<ProjectedEdge> edges,
            double tolerance,
            out AssociativeDimensionData data)
        {
            data = null;
            if (dimension.PointCount < 3)
            {
                return false;
            }

            // With linesOnly set, only Line2D candidates are searched, and center-line and
            // ellipse-center snapping are skipped.
            var anchors = new AssociativeDimensionAnchor[2];
            if (!TryMatchPoint(patch, edges, dimension.GetPoint(1), tolerance,
                    true, out anchors[0]) ||
                !TryMatchPoint(patch, edges, dimension.GetPoint(2), tolerance,
                    true, out anchors[1]))
            {
                return false;
            }
            // Both legs must come from different edges, otherwise there is no angle to intersect.
            if (anchors[0].EdgeId == anchors[1].EdgeId)
            {
                return false;
            }

            data = new AssociativeDimensionData
            {
                DrawingViewId = patch.DrawingViewId,
                Kind = AssociativeDimensionKind.Angular,
                Anchors = anchors,
                ReferenceOffset = dimension.DimLineRef - dimension.GetPoint(0),
                MeasurementScaleFactor = 1.0
            };
            return true;
        }

        /// <summary>
        /// Finds the anchor for one paper point. A center-line match is tried first, then an
        /// ellipse center, then the nearest edge curve. For the nearest curve, the point is
        /// classified as start point, end point or curve parameter. Distances are measured in
        /// unscaled projection space and multiplied by the placement factor, so all comparisons
        /// happen in paper units.
        /// </summary>
        private static bool TryMatchPoint(
            LayoutPatch patch,
            List<ProjectedEdge> edges,
            GeoPoint paperPoint,
            double paperTolerance,
            bool linesOnly,
            out AssociativeDimensionAnchor anchor)
        {
            anchor = null;
            // The target is mapped into unscaled projection space, the same space as the projected
            // curves in edges.
            var target = FromPaper(patch, new GeoPoint2D(paperPoint.x, paperPoint.y));
            double focus = PlacementFactor(patch);

            // Center-line points take priority over edge centers and edge points; angular matching
            // skips both because it needs lines.
            if (!linesOnly && AssociativeCenterLineSupport.TryMatchPoint(patch, paperPoint, out anchor))
            {
                return true;
            }

            if (!linesOnly)
            {
                ProjectedEdge nearestCenter = null;
                // Center snapping uses at most 0.00001 on paper regardless of the caller's
                // tolerance, and uses <= so a later ellipse at equal error replaces an earlier
                // one.
                double bestCenter = Math.Min(paperTolerance, 0.00001);
                foreach (var candidate in edges)
                {
                    // Only edges whose 3D curve is an Ellipse offer a center. ProjectUnscaled puts
                    // that center in the same space as target.
                    var ellipse = candidate.Edge.Curve3D as Ellipse;
                    if (ellipse == null) continue;
                    var projectedCenter = patch.Projection.ProjectUnscaled(ellipse.Center);
                    // For example, with a placement factor of 0.5, an unscaled distance of 0.00002
                    // becomes a paper error of 0.00001.
                    double error = (projectedCenter | target) * focus;
                    if (error <= bestCenter)
                    {
                        bestCenter = error;
                        nearestCenter = candidate;
                    }
                }
                if (nearestCenter != null)
                {
                    anchor = MakeAnchor(nearestCenter.Edge, 0.0,
                        AssociativeAnchorMode.Center);
                    return true;
                }
            }

            ProjectedEdge nearest = null;
            double bestPaperError = double.MaxValue;
            double bestParameter = 0.0;
            foreach (var candidate in edges)
            {
                if (linesOnly && !(candidate.Curve is Line2D))
                {
                    continue;
                }

                double parameter;
                double error;
                try
                {
                    // The parameter from PositionOf is what TryResolveAnchor later feeds to
                    // PointAt, so a Parameter-mode anchor follows its relative position along the
                    // curve. Line candidates use the absolute value of Distance, and other curves
                    // use MinDistance.
                    parameter = candidate.Curve.PositionOf(target);
                    error = linesOnly
                        ? Math.Abs(candidate.Curve.Distance(target))
                        : candidate.Curve.MinDistance(target);
                }
                catch
                {
                    continue;
                }
                error *= focus;

                // Strict less-than keeps the earliest candidate in enumeration order when errors
                // tie.
                if (error < bestPaperError)
                {
                    bestPaperError = error;
                    bestParameter = parameter;
                    nearest = candidate;
                }
            }

            // The comparison is in paper units because each error was multiplied by the placement
            // factor.
            if (nearest == null || bestPaperError > paperTolerance)
            {
                return false;
            }

            // Endpoint tolerance is converted from paper to unscaled units by dividing by the
            // placement factor, matching the space the projected curve lives in.
            double endpointTolerance = paperTolerance / Math.Max(focus, Precision.eps);
            var mode = AssociativeAnchorMode.Parameter;
            // Start point is checked first, so on a curve shorter than the tolerance an anchor
            // near both ends becomes StartPoint.
            if ((nearest.Curve.StartPoint | target) <= endpointTolerance)
            {
                mode = AssociativeAnchorMode.StartPoint;
            }
            else if ((nearest.Curve.EndPoint | target) <= endpointTolerance)
            {
                mode = AssociativeAnchorMode.EndPoint;
            }

            // Parameter is stored in every mode. In StartPoint and EndPoint mode, however,
            // resolution takes the curve's current endpoint, so the anchor stays at the end of an
            // edge whose length changes.
            anchor = MakeAnchor(nearest.Edge, bestParameter, mode);
            return true;
        }

        private static AssociativeDimensionAnchor MakeAnchor(
            Edge edge,
            double parameter,
            AssociativeAnchorMode mode)
        {
            // The id returned by EnsureDrawingId is the key that Update later looks up in the edge
            // lookup.
            return new AssociativeDimensionAnchor
            {
                EdgeId = edge.EnsureDrawingId(),
                Parameter = parameter,
                Mode = mode
            };
        }

        /// <summary>
        /// Every anchor must resolve; any missing edge or failed projection returns false before
        /// the dimension is touched. Radius and Normal are passed on unchanged.
        /// </summary>
        private static bool UpdateLinear(
            LayoutPatch patch,
            Dimension dimension,
            AssociativeDimensionData data,
            IReadOnlyDictionary<Guid, Edge> lookup,
            bool undoNecessary)
        {
            if (data.Anchors == null || data.Anchors.Length < 2)
            {
                return false;
            }

            var points = new GeoPoint[data.Anchors.Length];
            for (int i = 0; i < points.Length; ++i)
            {
                ICurve2D projected;
                if (!TryResolveAnchor(patch, data.Anchors[i], lookup, out points[i], out projected))
                {
                    return false;
                }
            }

            // The stored ReferenceOffset is added to this average, mirroring how TryCreateLinear
            // derived the offset from the original points.
            GeoPoint center = Average(points);
            GeoVector direction;
            if (data.LinearDirectionMode == 0)
            {
                direction = GeoVector.XAxis;
            }
            else if (data.LinearDirectionMode == 1)
            {
                direction = GeoVector.YAxis;
            }
            else
            {
                // In mode 2 the direction runs from the first to the last anchor; if they coincide
                // the current direction is kept.
                direction = points[points.Length - 1] - points[0];
                if (direction.IsNullVector())
                {
                    direction = dimension.DimLineDirection;
                }
            }

            return dimension.ApplyAssociativeGeometry(points,
                center + data.ReferenceOffset, direction, dimension.Radius,
                dimension.Normal, MeasurementScaleFactor(patch), undoNecessary);
        }

        /// <summary>
        /// Finds the anchored curve again, either as a model edge or as a silhouette contour. It
        /// projects the curve, checks that it is still circular, and moves the dimension's center
        /// and leader end to match.
        /// </summary>
        private static bool UpdateCircular(
            LayoutPatch patch,
            Dimension dimension,
            AssociativeDimensionData data,
            IReadOnlyDictionary<Guid, Edge> lookup,
            bool undoNecessary)
        {
            if (data.Anchors == null || data.Anchors.Length != 1)
            {
                return false;
            }

            ICurve curve3D;
            if (data.Anchors[0].Mode == AssociativeAnchorMode.Silhouette)
            {
                // Silhouette anchors are re-found by id among current contours, since they have no
                // model edge in the lookup.
                var contours = patch.GetCircularDimensionContours()
                    .Where(s => s.GetDrawingId(false) == data.Anchors[0].EdgeId)
                    .Take(2)
                    .ToArray();
                // As at creation, zero or several contours with the id make the update fail rather
                // than guess.
                if (contours.Length != 1) return false;
                curve3D = contours[0].Curve;
            }
            else
            {
                Edge edge;
                if (!lookup.TryGetValue(data.Anchors[0].EdgeId, out edge)
                    || edge?.Curve3D == null)
                {
                    return false;
                }
                curve3D = edge.Curve3D;
            }
            ICurve2D projected;
            try
            {
                projected = curve3D.GetProjectedCurve(patch.Projection.ProjectionPlane);
            }
            catch
            {
                return false;
            }

            GeoPoint2D center;
            double radius;
            if (!TryGetCircularData(projected, out center, out radius))
            {
                return false;
            }
            // The paper radius is the unscaled radius times the placement factor; for example, 4
            // times 2.5 gives 10.
            var paperCenter = ToPaper(patch, center);
            double paperRadius = radius * PlacementFactor(patch);

            // The current leader is preferred over the stored direction; the stored one is used
            // only with no points or a near-zero radius.
            GeoVector direction = dimension.PointCount > 0
                ? dimension.DimLineRef - dimension.GetPoint(0) : GeoVector.NullVector;
            double referenceLength;
            if (!direction.IsNullVector() && dimension.Radius > Precision.eps)
            {
                double currentDistance = direction.Length;
                direction.Norm();
                // Inside the circle the leader keeps its fraction of the radius; outside it keeps
                // its absolute overshoot. With Radius 10, a distance of 5 and a new paper radius
                // of 20 this gives 10; a distance of 12 gives 22.
                referenceLength = currentDistance < dimension.Radius
                    ? paperRadius * (currentDistance / dimension.Radius)
                    : paperRadius + (currentDistance - dimension.Radius);
            }
            else
            {
                // This branch uses the direction and extra length captured at creation, so a
                // dimension with no usable leader is rebuilt from stored data alone.
                direction = data.ReferenceDirection;
                if (direction.IsNullVector())
                {
                    direction = GeoVector.XAxis;
                }
                else
                {
                    direction.Norm();
                }
                // Clamped at zero so a circle shrinking below a negative stored extra never puts
                // the leader end on the opposite side of the center.
                referenceLength = Math.Max(0.0,
                    paperRadius + data.ReferenceExtra);
            }

            // The center goes into the dimension as its single point, and the leader end is placed
            // referenceLength along the chosen direction. DimLineDirection and Normal are kept.
            var point = new GeoPoint(paperCenter);
            var referencePoint = point + referenceLength * direction;
            return dimension.ApplyAssociativeGeometry(new[] { point },
                referencePoint, dimension.DimLineDirection, paperRadius,
                dimension.Normal, MeasurementScaleFactor(patch), undoNecessary);
        }

        /// <summary>
        /// Resolves both legs, requires each to project as a straight line, intersects the lines to
        /// get the vertex, and rebuilds the dimension with the same point layout that
        /// TryCreateAngular read.
        /// </summary>
        private static bool UpdateAngular(
            LayoutPatch patch,
            Dimension dimension,
            AssociativeDimensionData data,
            IReadOnlyDictionary<Guid, Edge> lookup,
            bool undoNecessary)
        {
            if (data.Anchors == null || data.Anchors.Length != 2)
            {
                return false;
            }

            GeoPoint aEnd;
            ICurve2D aCurve;
            if (!TryResolveAnchor(patch, data.Anchors[0], lookup, out aEnd, out aCurve))
            {
                return false;
            }
            GeoPoint bEnd;
            ICurve2D bCurve;
            if (!TryResolveAnchor(patch, data.Anchors[1], lookup, out bEnd, out bCurve))
            {
                return false;
            }

            // A leg edge that has become curved since creation no longer yields a Line2D, and the
            // update fails.
            var aLine = aCurve as Line2D;
            var bLine = bCurve as Line2D;
            if (aLine == null || bLine == null)
            {
                return false;
            }

            GeoPoint2D paperIntersection;
            // Lines are intersected in unscaled projection space and only then placed on paper.
            if (!Geometry.IntersectLL(aLine.StartPoint, aLine.EndPoint,
                    bLine.StartPoint, bLine.EndPoint, out paperIntersection))
            {
                return false;
            }
            // Parallel lines have no intersection and end the update above; otherwise the vertex
            // is moved to paper with z = 0.
            var vertex = new GeoPoint(ToPaper(patch, paperIntersection));

            // When the vertex coincides with a resolved anchor point, the angle leg would have
            // zero length, so a unit step along the line's direction supplies a usable point.
            if (Precision.IsEqual(vertex, aEnd))
            {
                aEnd = vertex + PaperDirection(patch, aLine.StartDirection);
            }
            if (Precision.IsEqual(vertex, bEnd))
            {
                bEnd = vertex + PaperDirection(patch, bLine.StartDirection);
            }

            // The order vertex, leg a, leg b matches the points 0, 1 and 2 that were read when the
            // dimension was bound.
            return dimension.ApplyAssociativeGeometry(
                new[] { vertex, aEnd, bEnd },
                vertex + data.ReferenceOffset, dimension.DimLineDirection,
                dimension.Radius, dimension.Normal, 1.0, undoNecessary);
        }

        /// <summary>
        /// Turns a stored anchor into a paper point and also returns the anchor's projected curve
        /// in unscaled space, which UpdateAngular needs for its lines. Center-line anchors are
        /// resolved by AssociativeCenterLineSupport, and all others by edge id.
        /// </summary>
        private static bool TryResolveAnchor(
            LayoutPatch patch,
            AssociativeDimensionAnchor anchor,
            IReadOnlyDictionary<Guid, Edge> lookup,
            out GeoPoint paperPoint,
            out ICurve2D projectedCurve)
        {
            paperPoint = GeoPoint.Origin;
            projectedCurve = null;

            if (anchor != null && anchor.Mode == AssociativeAnchorMode.CenterLine)
            {
                return AssociativeCenterLineSupport.TryResolvePoint(patch, anchor,
                    lookup, out paperPoint, out projectedCurve);
            }

            Edge edge;
            if (anchor == null || !lookup.TryGetValue(anchor.EdgeId, out edge) || edge?.Curve3D == null)
            {
                return false;
            }

            try
            {
                projectedCurve = edge.Curve3D.GetProjectedCurve(
                    patch.Projection.ProjectionPlane);
            }
            catch
            {
                return false;
            }
            if (projectedCurve == null)
            {
                return false;
            }

            GeoPoint2D unscaled;
            // Center mode uses the 3D ellipse center rather than the projected curve, so it fails
            // if the edge is no longer an Ellipse.
            if (anchor.Mode == AssociativeAnchorMode.Center)
            {
                var ellipse = edge.Curve3D as Ellipse;
                if (ellipse == null) return false;
                unscaled = patch.Projection.ProjectUnscaled(ellipse.Center);
            }
            else if (anchor.Mode == AssociativeAnchorMode.StartPoint)
            {
                unscaled = projectedCurve.StartPoint;
            }
            else if (anchor.Mode == AssociativeAnchorMode.EndPoint)
            {
                unscaled = projectedCurve.EndPoint;
            }
            else
            {
                // Parameter mode evaluates the value that PositionOf produced when the dimension
                // was bound.
                unscaled = projectedCurve.PointAt(anchor.Parameter);
            }
            paperPoint = new GeoPoint(ToPaper(patch, unscaled));
            return true;
        }

        /// <summary>
        /// Reports center and radius in the curve's own space, which is unscaled projection space
        /// for the callers here. Circles must have a radius above Precision.eps, and other curve
        /// types are rejected.
        /// </summary>
        private static bool TryGetCircularData(
            ICurve2D curve,
            out GeoPoint2D center,
            out double radius)
        {
            center = GeoPoint2D.Origin;
            radius = 0.0;

            var circle = curve as Circle2D;
            if (circle != null)
            {
                center = circle.Center;
                radius = circle.Radius;
                return radius > Precision.eps;
            }

            var ellipse = curve as Ellipse2D;
            if (ellipse != null)
            {
                center = ellipse.Center;
                // An ellipse is accepted as a circle only if four quarter-parameter samples all
                // lie within 1e-4 of their mean distance, which lets a circle projected with
                // slight distortion still count.
                double d0 = ellipse.PointAt(0.0) | center;
                double d25 = ellipse.PointAt(0.25) | center;
                double d50 = ellipse.PointAt(0.50) | center;
                double d75 = ellipse.PointAt(0.75) | center;
                // For example, sample distances of 10, 10.0005, 10 and 9.9995 average to 10 with a
                // largest deviation of 0.0005. That is within 10 * 1e-4 = 0.001, so the ellipse
                // counts as a circle.
                radius = (d0 + d25 + d50 + d75) * 0.25;
                double maxDeviation = Math.Max(Math.Max(Math.Abs(d0 - radius), Math.Abs(d25 - radius)),
                    Math.Max(Math.Abs(d50 - radius), Math.Abs(d75 - radius)));
                return radius > Precision.eps &&
                       maxDeviation <= Math.Max(radius * 1.0e-4, Precision.eps * 10.0);
            }

            return false;
        }

        /// <summary>
        /// The absolute value keeps distances positive even when the placement factor is negative.
        /// </summary>
        private static double PlacementFactor(LayoutPatch patch)
        {
            double factor, unusedX, unusedY;
            patch.Projection.GetPlacement(out factor, out unusedX, out unusedY);
            // Never below Precision.eps, so callers can divide by it.
            return Math.Max(Math.Abs(factor), Precision.eps);
        }

        /// <summary>
        /// For example, a paper factor of 2 yields 0.5, so a paper length of 20 is reported as a
        /// measurement of 10.
        /// </summary>
        private static double MeasurementScaleFactor(LayoutPatch patch)
        {
            double paperFactor, unusedX, unusedY;
            patch.Projection.GetPlacement(out paperFactor, out unusedX, out unusedY);
            paperFactor = Math.Abs(paperFactor);
            // Paper measurements are divided back to model size; a degenerate factor leaves them
            // unscaled.
            return double.IsFinite(paperFactor) && paperFactor > Precision.eps
                ? 1.0 / paperFactor : 1.0;
        }

        /// <summary>
        /// Uses the signed factor, so FromPaper is its exact inverse. For example, factor 2 with
        /// offset (10,5) maps (3,4) to (16,13), and FromPaper maps it back to (3,4).
        /// </summary>
        private static GeoPoint2D ToPaper(LayoutPatch patch, GeoPoint2D point)
        {
            double factor, offsetX, offsetY;
            patch.Projection.GetPlacement(out factor, out offsetX, out offsetY);
            return new GeoPoint2D(factor * point.x + offsetX, factor * point.y + offsetY);
        }

        /// <summary>
        /// Callers compare the result with curves from GetProjectedCurve, so it must use the same
        /// factor and offset as ToPaper.
        /// </summary>
        private static GeoPoint2D FromPaper(LayoutPatch patch, GeoPoint2D point)
        {
            double factor, offsetX, offsetY;
            patch.Projection.GetPlacement(out factor, out offsetX, out offsetY);
            // A near-zero factor is treated as 1 to avoid dividing by zero.
            if (Math.Abs(factor) < Precision.eps)
            {
                factor = 1.0;
            }
            return new GeoPoint2D(
                (point.x - offsetX) / factor,
                (point.y - offsetY) / factor);
        }

        /// <summary>
        /// The factor is positive, so scaling before normalizing keeps the direction; the result is
        /// a unit vector in the paper plane, or the null vector for a null input.
        /// </summary>
        private static GeoVector PaperDirection(LayoutPatch patch, GeoVector2D direction)
        {
            double factor = PlacementFactor(patch);
            var result = new GeoVector(factor * direction.x,
                factor * direction.y, 0.0);
            if (!result.IsNullVector())
            {
                result.Norm();
            }
            return result;
        }

        /// <summary>
        /// Averages the dimension's current points, giving the center that the stored linear
        /// ReferenceOffset is measured from.
        /// </summary>
        private static GeoPoint AverageDimensionPoints(Dimension dimension)
        {
            var points = new GeoPoint[dimension.PointCount];
            for (int i = 0; i < points.Length; ++i)
            {
                points[i] = dimension.GetPoint(i);
            }
            return Average(points);
        }

        private static GeoPoint Average(GeoPoint[] points)
        {
            // Empty input yields the origin instead of dividing by zero.
            if (points == null || points.Length == 0)
            {
                return GeoPoint.Origin;
            }
            double x = 0.0, y = 0.0, z = 0.0;
            for (int i = 0; i < points.Length; ++i)
            {
                x += points[i].x;
                y += points[i].y;
                z += points[i].z;
            }
            return new GeoPoint(x / points.Length, y / points.Length, z / points.Length);
        }

        /// <summary>
        /// One match candidate: either a model Edge or a Silhouette contour is set, and Curve holds
        /// its unscaled 2D projection. GetProjectedEdges sets only Edge, which TryMatchPoint relies
        /// on when it reads candidate.Edge.
        /// </summary>
        private sealed class ProjectedEdge
        {
            internal Edge Edge;
            internal DrawingSilhouetteCurve Silhouette;
            internal ICurve2D Curve;
        }
    }
}
