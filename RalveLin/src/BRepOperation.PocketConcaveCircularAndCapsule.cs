/*
 * Rebuilds solids so that concave pocket edges get a round fillet. A closed circular edge between
 * a planar floor and a cylindrical wall is handled by replacing the floor with a smaller disc and
 * adding fillet faces and a shortened ruled wall. The faces are then sewn, and the largest valid
 * closed shell is kept. Other concave chains, and single straight edges between two planes, get a
 * wedge solid that is united with the original; a direct rebuild, a segmented union or a connect
 * step serve as alternatives. The remaining helpers orient face normals, measure depth, take edge
 * midpoints, and analyze or build a two-radius capsule outline from circles and tangent lines.
 */
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Shapes;
using MathNet.Numerics.LinearAlgebra.Double;
using System;
using System.Collections.Generic;
using System.Linq;

namespace RalveLin
{
    /// <summary>
    /// Boundary representation operations 
    /// </summary>
    public partial class BRepOperation
       : OctTree<BRepItem>

    {
        /// <summary>
        /// Returns the rounded shell or null. The result is sewn from clones of the kept faces of
        /// toRound plus newly built floor, fillet and wall faces.
        /// </summary>
        private static Shell TryRoundPocketConcaveCircularEdgeChain(
            Shell toRound,
            Edge[] edges,
            double radius)
        {
            // Local exit for every rejection below. A reason string is passed for each case, but
            // the returned value is always null.
            Shell Fail(string reason)
            {
                return null;
            }

            if (toRound == null ||
                edges == null ||
                edges.Length == 0 ||
                radius <= Precision.eps)
            {
                return Fail("invalid input");
            }

            Path path;
            // The selected edges must form one closed smooth path. The false argument is passed
            // through to the ordering helper unchanged.
            if (!TryOrderClosedSmoothCurvePathByGeometry(edges, out path, false))
            {
                return Fail("selected edges are not one closed smooth path");
            }

            Face planeFace;
            PlaneSurface planeSurface;
            // The planar face shared by all selected edges becomes the floor, so each edge's other
            // face is the side wall that is checked next.
            if (!TryGetCommonPlanarFace(edges, out planeFace, out planeSurface))
            {
                return Fail("missing common planar face");
            }

            HashSet<Face> cylinderFaces = new HashSet<Face>();
            ICylinder cylinder = null;
            GeoVector cylinderAxis = GeoVector.NullVector;
            double cylinderRadius = 0.0;
            // Provisional tolerance until the first cylinder is seen. After that it scales with
            // that cylinder's radius: radius 10 gives max(1e-5, eps·1000).
            double tolerance = Precision.eps * 1000.0;

            for (int i = 0; i < edges.Length; ++i)
            {
                // Each edge's face across from the floor must be a cylinder matching the first one
                // in radius and axis direction. This lets a wall split into several faces count as
                // one cylinder.
                Face cylindricalFace = edges[i].OtherFace(planeFace);
                if (cylindricalFace == null || !(cylindricalFace.Surface is ICylinder cyl))
                {
                    return Fail("missing cylindrical side face");
                }

                Axis axis = cyl.Axis;
                GeoVector axisDirection = axis.Direction;
                if (axisDirection.IsNullVector())
                {
                    return Fail("null cylinder axis");
                }
                // Norm normalizes in place, so the axis used in later dot products is a unit
                // vector.
                axisDirection.Norm();

                if (cylinder == null)
                {
                    cylinder = cyl;
                    cylinderAxis = axisDirection;
                    cylinderRadius = cyl.Radius;
                    tolerance = Math.Max(cylinderRadius * 1e-6, Precision.eps * 1000.0);
                }
                else
                {
                    // Only radius and axis direction are compared here. Whether the axes coincide
                    // in position is covered later, when every circle center is checked against
                    // the axis-plane intersection.
                    if (Math.Abs(cyl.Radius - cylinderRadius) > tolerance ||
                        !Precision.SameDirection(cylinderAxis, axisDirection, false))
                    {
                        return Fail("different cylindrical side faces");
                    }
                }

                cylinderFaces.Add(cylindricalFace);
            }

            // The fillet must be strictly smaller than the hole radius. Cylinder radius 10 with
            // fillet 2 passes; fillet 10 fails.
            if (cylinder == null || cylinderRadius <= radius + tolerance)
            {
                return Fail("invalid cylinder radius");
            }

            Plane basePlane = planeSurface.Plane;
            GeoVector floorNormal = basePlane.Normal;
            if (floorNormal.IsNullVector())
            {
                return Fail("null plane normal");
            }
            floorNormal.Norm();

            // Requires |cos| of the angle between floor normal and cylinder axis to be at least
            // 0.999999. Either orientation is accepted, so the wall stands perpendicular to the
            // floor.
            if (Math.Abs(floorNormal * cylinderAxis) < 0.999999)
            {
                return Fail("cylinder is not perpendicular to plane");
            }

            GeoPoint circleCenter;
            try
            {
                // The point where the axis pierces the floor plane becomes the common center of
                // all path circles. An exception from Intersect ends as a failure.
                circleCenter = basePlane.Intersect(cylinder.Axis.Location, cylinder.Axis.Direction);
            }
            catch
            {
                return Fail("axis-plane intersection failed");
            }

            // A point on the path fixes the radial direction that later orients the replacement
            // circles and the floor probe. The 0.25 sample is a second attempt if the start point
            // yields a null vector.
            GeoPoint pathStart = path.StartPoint;
            GeoVector radialDirection = pathStart - circleCenter;
            if (radialDirection.IsNullVector())
            {
                pathStart = path.PointAt(0.25);
                radialDirection = pathStart - circleCenter;
            }

            if (radialDirection.IsNullVector())
            {
                return Fail("null radial direction");
            }
            radialDirection.Norm();

            for (int i = 0; i < edges.Length; ++i)
            {
                // Every edge must be a true circle with the cylinder radius, centered within
                // tolerance of the intersection point. The | operator gives the distance between
                // two points.
                if (!(edges[i].Curve3D is Ellipse ellipse) || !ellipse.IsCircle)
                {
                    return Fail("path contains non-circular edge");
                }

                if (Math.Abs(ellipse.Radius - cylinderRadius) > tolerance ||
                    (ellipse.Center | circleCenter) > tolerance)
                {
                    return Fail("path circle differs from cylinder");
                }
            }

            // The path start must lie on the floor's outer outline and the circle center strictly
            // inside it. This means the circle bounds the floor from outside rather than being one
            // of its holes.
            GeoPoint2D centerPosition = planeSurface.PositionOf(circleCenter);
            GeoPoint2D startPosition = planeSurface.PositionOf(pathStart);
            Shapes.Border.Position outlinePosition = planeFace.Area.Outline.GetPosition(startPosition);
            Shapes.Border.Position centerBorderPosition = planeFace.Area.Outline.GetPosition(centerPosition);
            if (outlinePosition != Shapes.Border.Position.OnCurve ||
                centerBorderPosition != Shapes.Border.Position.Inside)
            {
                return Fail("selected circle is not the planar outline");
            }

            // Probes a short step to both sides of the path start; fillet 2 gives a step of 0.2.
            // Exactly one side must be inside the floor area, otherwise the material side is
            // ambiguous.
            double probe = Math.Max(radius * 0.1, cylinderRadius * 1e-6);
            bool inwardPlus = planeFace.Area.Contains(
                planeSurface.PositionOf(pathStart + probe * radialDirection),
                false);
            bool inwardMinus = planeFace.Area.Contains(
                planeSurface.PositionOf(pathStart - probe * radialDirection),
                false);
            if (inwardPlus == inwardMinus)
            {
                return Fail("cannot determine floor inward direction");
            }

            // floorVoidDirection points from the edge into the floor area. The dot test accepts
            // only the case where it opposes radialDirection, that is, floor material toward the
            // center as at the bottom of a round pocket.
            GeoVector floorVoidDirection = inwardPlus ? radialDirection : -radialDirection;
            floorVoidDirection.Norm();
            if (floorVoidDirection * radialDirection > -0.5)
            {
                return Fail("planar material is not inside the selected circle");
            }

            // Measures the wall's extent along the axis, from the floor center, over all vertices
            // of the collected wall faces.
            double minAlongAxis = double.MaxValue;
            double maxAlongAxis = double.MinValue;
            foreach (Face face in cylinderFaces)
            {
                foreach (Vertex vertex in face.Vertices)
                {
                    double along = (vertex.Position - circleCenter) * cylinderAxis;
                    minAlongAxis = Math.Min(minAlongAxis, along);
                    maxAlongAxis = Math.Max(maxAlongAxis, along);
                }
            }

            GeoVector wallVoidDirection;
            double wallHeight;
            // The wall is taken to run toward the side with the larger extent. Vertices at 0 and
            // 15 give +axis and height 15; vertices at 0 and −15 give −axis and height 15.
            if (maxAlongAxis >= -minAlongAxis)
            {
                wallVoidDirection = cylinderAxis;
                wallHeight = maxAlongAxis;
            }
            else
            {
                wallVoidDirection = -cylinderAxis;
                wallHeight = -minAlongAxis;
            }

            // Two height checks follow: first the fillet radius, then the tangent distance must
            // stay below the wall height by more than tolerance, so the shortened wall keeps a
            // positive length.
            if (wallHeight <= radius + tolerance)
            {
                return Fail("radius exceeds wall height");
            }

            double tangentDistance, theta;
            // tangentDistance is how far each fillet tangent line lies from the original edge
            // along both void directions. theta is not used afterwards.
            if (!TryGetPocketFilletDimensions(
                    floorVoidDirection,
                    wallVoidDirection,
                    radius,
                    out tangentDistance,
                    out theta))
            {
                return Fail("invalid fillet dimensions");
            }

            if (wallHeight <= tangentDistance + tolerance)
            {
                return Fail("wall too short");
            }

            // The dot product is about −1 here, so this shrinks the floor disc by the tangent
            // distance. Radius 10 with tangent distance 2 gives about 8.
            double projectedOffset = tangentDistance * (floorVoidDirection * radialDirection);
            double reducedFloorRadius = cylinderRadius + projectedOffset;

            // Decides which faces to drop. It accepts the collected wall faces plus any cylinder
            // with the same radius and a parallel axis whose axis line passes within tolerance of
            // the floor center, so unselected pieces of the same wall are replaced too.
            bool IsSameCylindricalWall(Face face)
            {
                if (face == null)
                {
                    return false;
                }

                if (cylinderFaces.Contains(face))
                {
                    return true;
                }

                if (!(face.Surface is ICylinder cyl))
                {
                    return false;
                }

                GeoVector axis = cyl.Axis.Direction;
                if (axis.IsNullVector())
                {
                    return false;
                }
                axis.Norm();

                if (Math.Abs(cyl.Radius - cylinderRadius) > tolerance ||
                    !Precision.SameDirection(axis, cylinderAxis, false))
                {
                    return false;
                }

                GeoPoint close = Geometry.DropPL(circleCenter, cyl.Axis.Location, axis);
                return (close | circleCenter) <= tolerance;
            }

                        // Reverses a 2D loop by taking the curves in backward order and flipping
                        // clones of them, so the input curves are left untouched. A null loop
                        // yields null.
                        Curve2D.ICurve2D[] ReverseLoop(
                            Curve2D.ICurve2D[] loop)
                        {
                            if (loop == null)
                            {
                                return null;
                            }

                            Curve2D.ICurve2D[] reversed = new Curve2D.ICurve2D[loop.Length];
                            for (int i = 0; i < loop.Length; ++i)
                            {
                                reversed[i] = loop[loop.Length - 1 - i].Clone();
                                reversed[i].Reverse();
                            }
                            return reversed;
                        }

            // Builds the new floor disc in the frame spanned by radialDirection and the given
            // second axis. The circle is split at its parameter midpoint, projected into the
            // floor's parameter space and optionally reversed. Returns null if any projection or
            // the border fails.
            Face MakeReducedFloorFace(GeoVector circleDirectionY, bool reverseOutline)
            {
                Ellipse floorCircle = Ellipse.Construct();
                floorCircle.SetCirclePlaneCenterRadius(
                    new Plane(circleCenter, radialDirection, circleDirectionY),
                    circleCenter,
                    reducedFloorRadius);

                ICurve[] curves = floorCircle.Split(0.5);
                Curve2D.ICurve2D[] outline = new Curve2D.ICurve2D[curves.Length];
                for (int i = 0; i < curves.Length; ++i)
                {
                    outline[i] = planeSurface.GetProjectedCurve(curves[i], 0.0);
                    if (outline[i] == null)
                    {
                        return null;
                    }
                }

                if (reverseOutline)
                {
                    outline = ReverseLoop(outline);
                }

                // The border is taken in the given orientation, so the reverseOutline flag decides
                // which way the outer loop runs.
                Shapes.Border border = Shapes.Border.FromOrientedList(outline);
                if (border == null)
                {
                    return null;
                }

                // The reduced floor keeps every hole of the original floor, each used as a clone.
                Shapes.Border[] originalHoles = planeFace.Area.Holes;
                Shapes.Border[] holeClones = new Shapes.Border[originalHoles.Length];
                for (int i = 0; i < originalHoles.Length; ++i)
                {
                    holeClones[i] = originalHoles[i].Clone();
                }

                Shapes.SimpleShape shape = new Shapes.SimpleShape(border, holeClones);
                return Face.MakeFace(new PlaneSurface(basePlane), shape);
            }

            // Attempts one full rebuild for a given circle direction and floor orientation. It
            // uses the kept face clones, the reduced floor, fillet faces along the original
            // circle, and a ruled wall from the tangent height to the wall top, then sews them.
            // Returns null on any failed step.
            Shell BuildCandidate(GeoVector circleDirectionY, bool reverseFloorOutline)
            {
                if (circleDirectionY.IsNullVector())
                {
                    return null;
                }
                circleDirectionY.Norm();

                Ellipse originalCircle = Ellipse.Construct();
                originalCircle.SetCirclePlaneCenterRadius(
                    new Plane(circleCenter, radialDirection, circleDirectionY),
                    circleCenter,
                    cylinderRadius);

                // The split pieces of the full-size circle form the closed path for the fillet
                // faces. The same pieces, translated, later bound the new wall.
                ICurve[] originalCurves = originalCircle.Split(0.5);
                Path splitPath = Path.Construct();
                if (!splitPath.Set(originalCurves) || !splitPath.IsClosed)
                {
                    return null;
                }

                Face reducedFloorFace = MakeReducedFloorFace(circleDirectionY, reverseFloorOutline);
                if (reducedFloorFace == null)
                {
                    return null;
                }

                // Clones every input face except the floor and the same-wall faces. Those two are
                // replaced by new geometry.
                List<Face> facesForSew = new List<Face>();
                foreach (Face face in toRound.Faces)
                {
                    if (ReferenceEquals(face, planeFace) || IsSameCylindricalWall(face))
                    {
                        continue;
                    }

                    if (face.Clone() is Face clone)
                    {
                        facesForSew.Add(clone);
                    }
                }

                facesForSew.Add(reducedFloorFace);

                if (!AddPocketFilletFacesAlongPath(
                        facesForSew,
                        splitPath,
                        floorVoidDirection,
                        wallVoidDirection,
                        radius))
                {
                    return null;
                }

                // The new wall starts where the fillet meets it, tangentDistance along the wall
                // direction, and ends at wallHeight, the far end of the old wall found from its
                // vertices.
                ModOp floorTangentTranslation =
                    ModOp.Translate(tangentDistance * wallVoidDirection);
                ModOp wallRuledTranslation =
                    ModOp.Translate(wallHeight * wallVoidDirection);

                for (int i = 0; i < originalCurves.Length; ++i)
                {
                    ICurve tangentCurve =
                        originalCurves[i].CloneModified(floorTangentTranslation);
                    ICurve topCurve =
                        originalCurves[i].CloneModified(wallRuledTranslation);

                    // Adds one ruled face per circle piece between the two translated copies.
                    // Together they replace the wall above the fillet.
                    if (!AddRuledFaceBetweenCurvesForIxviTo(
                            facesForSew,
                            tangentCurve,
                            topCurve))
                    {
                        return null;
                    }
                }

                Shell best = null;
                double bestAbsoluteVolume = double.MinValue;
                // The sewing tolerance scales with the fillet radius: radius 2 gives 2e-5 unless
                // eps·1000 is larger.
                double[] precisions =
                    new double[]
                    {
                        Math.Max(radius * 1e-5, Precision.eps * 1000.0)
                    };

                Shell[] candidates;

                try
                {
                    candidates = Make3D.SewFaces(facesForSew.ToArray(), precisions[0], false);
                }
                catch
                {
                    return null;
                }

                if (candidates == null)
                {
                    return null;
                }

                // Each sewn shell is re-oriented and checked, and an exception skips that shell.
                // Only closed shells without open edges that pass the consistency check count, and
                // the one with the largest absolute volume is returned.
                for (int i = 0; i < candidates.Length; ++i)
                {
                    Shell candidate = candidates[i];
                    if (candidate == null)
                    {
                        continue;
                    }

                    try
                    {
                        candidate.RecalcVertices();
                        candidate.AssertOutwardOrientation();

                        if (candidate.OpenEdges.Length != 0 ||
                            !candidate.IsClosed ||
                            !candidate.CheckConsistency())
                        {
                            continue;
                        }

                        double absoluteVolume =
                            Math.Abs(candidate.Volume(Precision.eps));
                        if (best == null || absoluteVolume > bestAbsoluteVolume)
                        {
                            best = candidate;
                            bestAbsoluteVolume = absoluteVolume;
                        }
                    }
                    catch
                    {
                    }
                }

                return best;
            }

            // Checked before any rebuild: the shrunken floor radius must stay positive and
            // strictly below the cylinder radius, both by more than tolerance.
            if (reducedFloorRadius <= tolerance ||
                reducedFloorRadius >= cylinderRadius - tolerance)
            {
                return Fail("invalid reduced floor radius");
            }

            // The cross product of the floor normal and the in-plane radial direction gives the
            // second in-plane axis for the circle frames.
            GeoVector circleDirectionY = floorNormal ^ radialDirection;
            if (circleDirectionY.IsNullVector())
            {
                return Fail("null circle direction");
            }
            circleDirectionY.Norm();

            // Tries up to four combinations of circle direction sign and floor outline
            // orientation, in this order. The first that yields a valid shell is returned, and the
            // remaining ones are not built.
            Shell result =
                BuildCandidate(circleDirectionY, false) ??
                BuildCandidate(circleDirectionY, true) ??
                BuildCandidate(-circleDirectionY, false) ??
                BuildCandidate(-circleDirectionY, true);

            if (result == null)
            {
                return Fail("candidate rebuild failed");
            }

            return result;
        }

        /// <summary>
        /// Rounds a chain of at least two concave edges, either by rebuilding it or by adding fill
        /// geometry and merging it with the solid. The strategy depends on whether the path is open
        /// or closed. Returns null when no strategy succeeds.
        /// </summary>
        private static Shell TryRoundPocketConcaveEdgeChainByUnion(
                    Shell toRound,
                    Edge[] edges,
                    double radius)
        {
            if (toRound == null ||
                edges == null ||
                edges.Length < 2 ||
                radius <= Precision.eps)
            {
                return null;
            }



            // Rejects at once any chain whose edges touch swept, toroidal or spherical faces on
            // either side.
            if (edges.Any(e =>
                e.PrimaryFace?.Surface is GeneralSweptCurve ||
                e.SecondaryFace?.Surface is GeneralSweptCurve ||
                e.PrimaryFace?.Surface is ToroidalSurface ||
                e.SecondaryFace?.Surface is ToroidalSurface ||
                e.PrimaryFace?.Surface is SphericalSurface ||
                e.SecondaryFace?.Surface is SphericalSurface))
            {

                return null;
            }

            List<Edge> orderedEdges;
            Path path;
            // The loop further down pairs orderedEdges[i] with path.Curves[i] by index.
            if (!TryOrderSmoothEdgeChain(
                    edges,
                    out orderedEdges,
                    out path))
            {
                return null;
            }

            GeoVector primaryInward = GeoVector.NullVector;
            GeoVector secondaryInward = GeoVector.NullVector;
            bool haveVoidDirections = false;
            Face commonPlanarFace = null;
            ICurve[] pathCurves;
            int edgesToTestCount;
            double allowedRadius;

            // An open chain on a common planar face with known void directions goes entirely to
            // the open-boundary variants. Their result is returned even when null, so no other
            // strategy and no radius clamping applies on that branch.
            if (!path.IsClosed &&
                TryGetCommonPlanarFace(edges, out Face boundaryCommonPlanarFace, out PlaneSurface boundaryCommonPlane) &&
                TryGetOpenBoundaryChainPocketVoidDirections(
                    toRound,
                    boundaryCommonPlanarFace,
                    path,
                    radius,
                    out primaryInward,
                    out secondaryInward))
            {

                haveVoidDirections = true;
                commonPlanarFace = boundaryCommonPlanarFace;



                Shell boundaryCandidate = TryRebuildPocketConcaveOpenBoundaryChainVariants(
                    toRound,
                    commonPlanarFace,
                    orderedEdges,
                    path,
                    radius,
                    primaryInward,
                    secondaryInward);

                return boundaryCandidate ?? null;
            }
            else
            {


                // Otherwise the void directions come from the first ordered plane–plane edge that
                // is concave and yields pocket void directions. Edges between other surfaces, or
                // edges failing any test, are skipped.
                pathCurves = path.Curves;
                edgesToTestCount = Math.Min(orderedEdges.Count, pathCurves.Length);
                for (int i = 0; i < edgesToTestCount; ++i)
                {
                    Edge edge = orderedEdges[i];
                    if (!(edge.PrimaryFace?.Surface is PlaneSurface) ||
                        !(edge.SecondaryFace?.Surface is PlaneSurface))
                    {
                        continue;
                    }

                    // The tangent is sampled at the middle of the path curve, falling back to the
                    // edge curve if that is null. It is used to find each face's inward direction
                    // at the edge midpoint.
                    GeoVector sampleTangent = pathCurves[i].DirectionAt(0.5);
                    if (sampleTangent.IsNullVector())
                    {
                        sampleTangent = edge.Curve3D.DirectionAt(0.5);
                    }
                    if (sampleTangent.IsNullVector())
                    {
                        continue;
                    }
                    sampleTangent.Norm();

                    GeoPoint sample = edge.Curve3D.PointAt(0.5);
                    GeoVector primaryNormal;
                    GeoVector secondaryNormal;
                    if (!TryGetInwardDirectionOnFace(
                            edge.PrimaryFace,
                            edge,
                            sample,
                            sampleTangent,
                            out primaryNormal) ||
                        !TryGetInwardDirectionOnFace(
                            edge.SecondaryFace,
                            edge,
                            sample,
                            sampleTangent,
                            out secondaryNormal))
                    {
                        continue;
                    }

                    if (!IsConcavePlanePlaneEdge(
                            toRound,
                            sample,
                            primaryNormal,
                            radius,
                            secondaryNormal,
                            radius))
                    {
                        continue;
                    }

                    if (!TryGetPocketVoidDirections(
                            toRound,
                            sample,
                            primaryNormal,
                            radius,
                            secondaryNormal,
                            radius,
                            out primaryInward,
                            out secondaryInward,
                            out _))
                    {
                        continue;
                    }

                    haveVoidDirections = true;
                    break;
                }
            }

            // Without one qualifying plane–plane edge there are no void directions, so the chain
            // is not handled.
            if (!haveVoidDirections)
            {



                return null;
            }

            // V1.28d.7: fuer Kreis-Kreis-Ecken darf eine CAD-Abrundung nicht groesser
            // als der Eckradius sein. Sonst entsteht automatisch ein anderes CAD-Objekt
            // ohne echte Fase, z.B. ein Zylinder mit einer haengenden Halbkugel.
            allowedRadius = radius;
            // For each circular path curve with radius R, tol = max(R·1e-4, eps·1000). A fillet
            // above R + tol rejects the chain; one within tol of R is lowered to R − tol. With R =
            // 5, tol is 5e-4: fillet 5 becomes 4.9995, and fillet 5.001 returns null.
            foreach (ICurve pathCurve in path.Curves)
            {
                if (pathCurve is Ellipse pathEllipse && pathEllipse.IsCircle)
                {
                    double curveRadius = pathEllipse.Radius;
                    double curveTol = Math.Max(curveRadius * 1e-4, Precision.eps * 1000.0);
                    if (radius > curveRadius + curveTol)
                    {
                        return null;
                    }

                    if (radius > curveRadius - curveTol)
                    {
                        // Exakt gleiche Radien: bewusst eine etwas kleinere Abrundung erzeugen.
                        allowedRadius = Math.Min(allowedRadius, curveRadius - curveTol);
                    }
                }
            }



            // Closed chains try the direct rebuild first, using the clamped radius and the void
            // directions found above.
            if(path.IsClosed)
            {
                
                Shell topLevelClosedChainShape =
                    TryRebuildPocketConcaveClosedEdgeChain(
                        toRound,
                        orderedEdges,
                        path,
                        allowedRadius,
                        primaryInward,
                        secondaryInward);

                if (topLevelClosedChainShape != null)
                {
                    return topLevelClosedChainShape;
                }

                // The segmented boolean for closed chains runs only when
                // IXVITO_FILLET_ALLOW_SLOW_BOOLEAN is "1" or "true", in any case. Otherwise a
                // closed chain that the rebuild cannot handle returns null.
                bool allowSlowClosedBoolean = false;
                // Reading the variable is wrapped, so any exception leaves the slow path disabled.
                try
                {
                    string sw = Environment.GetEnvironmentVariable("IXVITO_FILLET_ALLOW_SLOW_BOOLEAN");
                    allowSlowClosedBoolean =
                        sw == "1" || String.Equals(sw, "true", StringComparison.OrdinalIgnoreCase);
                }
                catch
                {
                }

                if (!allowSlowClosedBoolean)
                {
                    return null;
                }

                // The segmented union result is returned as it is, null included.
                Shell closedSegmentUnionShape =
                    TryRoundPocketConcaveClosedEdgeChainBySegmentedUnion(
                        toRound,
                        orderedEdges,
                        path,
                        allowedRadius);

                return closedSegmentUnionShape;
            }
            else
            {
                // Both blocks run only when commonPlanarFace is set. The warm-up call precedes the
                // adaptive wedge build and takes the same arguments.
                if (commonPlanarFace != null)
                {
                    WarmUpPocketFilletAdaptiveSectionsForOpenChain(
                        toRound,
                        commonPlanarFace,
                        orderedEdges,
                        path,
                        allowedRadius);

                }

                if (commonPlanarFace != null)
                {
                    Shell pathAlignedAdaptive =
                        MakePocketFilletAdaptiveAddWedgeShellAlongOpenChain(
                            toRound,
                            commonPlanarFace,
                            orderedEdges,
                            path,
                            allowedRadius);

                    // The adaptive wedge is united only if it has no open edges. If it has open
                    // edges, or the union fails, the segmented wedge is tried next.
                    if (pathAlignedAdaptive != null &&
                        pathAlignedAdaptive.OpenEdges.Length == 0)
                    {
                        Shell pathAlignedUnion =
                            TryUnionPocketWedge(toRound, pathAlignedAdaptive);
                        if (pathAlignedUnion != null)
                        {



                            return pathAlignedUnion;
                        }

                    }
                }




                // Fallback wedge swept along the whole path, using the single pair of void
                // directions found earlier and the clamped radius.
                Shell wedgeShell = MakePocketFilletAddWedgeShellAlongPathSegmented(
                    path,
                    primaryInward,
                    secondaryInward,
                    allowedRadius);

                if (wedgeShell == null)
                {

                    return null;
                }

                // A wedge with open edges skips both the union and the connect step and ends in
                // null.
                if (wedgeShell != null && wedgeShell.OpenEdges.Length == 0)
                {
                    Shell wedgeUnion =
                        TryUnionPocketWedge(toRound, wedgeShell);



                    if (wedgeUnion != null)
                    {
                        return wedgeUnion;
                    }

                    RalveLin.GeoObject.Shell connectedWedgeShape = null;
                    try
                    {
                        // primaryInward and secondaryInward act as the two offset axes for the
                        // probe search. Each is normalized when non-null.
                        GeoVector tangentForConnect = primaryInward;
                        GeoVector inwardForConnect = secondaryInward;
                        if (!tangentForConnect.IsNullVector())
                        {
                            tangentForConnect.Norm();
                        }
                        if (!inwardForConnect.IsNullVector())
                        {
                            inwardForConnect.Norm();
                        }

                        bool connectPointFound = false;
                        GeoPoint connectPoint = path.StartPoint;
                        // The four diagonal offsets combine both axes with each sign. They are
                        // sums of unit vectors, so the actual step is the scale times their
                        // length, about 1.41 times the scale when the axes are perpendicular.
                        GeoVector[] candidateOffsets =
                            new GeoVector[]
                            {
                                -tangentForConnect - inwardForConnect,
                                -tangentForConnect + inwardForConnect,
                                tangentForConnect - inwardForConnect,
                                tangentForConnect + inwardForConnect
                            };

                        // Three step sizes are tried; a clamped radius of 2 gives 0.5, 1 and 2.
                        double connectStep =
                            Math.Max(allowedRadius * 0.25, Precision.eps * 10000.0);
                        double[] connectScales =
                            new double[]
                            {
                                connectStep,
                                connectStep * 2.0,
                                connectStep * 4.0
                            };

                        // The search runs edge by edge, then offset, then scale. The first test
                        // point inside toRound ends all three loops, and a containment exception
                        // just skips that point.
                        for (int referenceEdgeIndex = 0;
                             !connectPointFound && referenceEdgeIndex < orderedEdges.Count;
                             ++referenceEdgeIndex)
                        {
                            Edge referenceEdge = orderedEdges[referenceEdgeIndex];
                            if (referenceEdge?.Curve3D == null)
                            {
                                continue;
                            }

                            GeoPoint referenceMid = referenceEdge.Curve3D.PointAt(0.5);
                            for (int offsetIndex = 0;
                                 !connectPointFound && offsetIndex < candidateOffsets.Length;
                                 ++offsetIndex)
                            {
                                if (candidateOffsets[offsetIndex].IsNullVector())
                                {
                                    continue;
                                }

                                for (int scaleIndex = 0;
                                     !connectPointFound && scaleIndex < connectScales.Length;
                                     ++scaleIndex)
                                {
                                    GeoPoint testPoint =
                                        referenceMid +
                                        connectScales[scaleIndex] * candidateOffsets[offsetIndex];

                                    try
                                    {
                                        if (toRound.Contains(testPoint))
                                        {
                                            connectPoint = testPoint;
                                            connectPointFound = true;
                                        }
                                    }
                                    catch
                                    {
                                    }
                                }
                            }
                        }

                        // If no probe point was inside, the point one step along the first
                        // diagonal from the path start is used without a containment test.
                        if (!connectPointFound)
                        {
                            GeoVector fallbackDirection =
                                -tangentForConnect - inwardForConnect;
                            if (!fallbackDirection.IsNullVector())
                            {
                                connectPoint = path.StartPoint + connectStep * fallbackDirection;
                                connectPointFound = true;
                            }
                        }

                        if (connectPointFound)
                        {
                            connectedWedgeShape =
                            TryConnectOriginalAndPocketWedge(
                                toRound,
                                wedgeShell,
                                connectPoint);
                        }
                    }
                    catch
                    {
                        connectedWedgeShape = null;
                    }

                    if (connectedWedgeShape != null)
                    {
                        // V1.30.6: Connect ist keine gute Geometrie, wenn Naht blieb
                    int connectedOpenCount = int.MaxValue;
                    bool connectedConsistent = false;
                    try { connectedOpenCount = connectedWedgeShape.OpenEdges.Length; } catch { }
                    try { connectedConsistent = connectedWedgeShape.CheckConsistency(); } catch { }
                    // A connected result is accepted only if it has no open edges, passes the
                    // consistency check, and has at least as many faces as the input. If reading
                    // either property throws, its default rejects the result.
                    if (connectedOpenCount == 0 && connectedConsistent && connectedWedgeShape.Faces.Length >= toRound.Faces.Length)
                    {
                        return connectedWedgeShape;
                    }



                    }
                }

                // Every other outcome of the open-chain branch ends here with null.
                return null;
            }


        }



        /// <summary>
        /// Rounds one straight edge between two planar faces by uniting a fillet wedge with the
        /// solid. Any other edge type, or any failed check, gives null.
        /// </summary>
        private static Shell TryRoundPocketConcaveEdgeByUnion(
            Shell toRound,
            Edge edge,
            double radius)
        {
            if (toRound == null || edge == null || radius <= Precision.eps)
            {
                return null;
            }

            if (!(edge.Curve3D is Line))
            {
                return null;
            }

            // Both adjacent faces must exist and be planar for the tests below.
            if (!(edge.PrimaryFace.Surface is PlaneSurface) ||
                !(edge.SecondaryFace.Surface is PlaneSurface))
            {
                return null;
            }

            GeoPoint startPoint = edge.Vertex1.Position;
            GeoPoint endPoint = edge.Vertex2.Position;
            GeoVector direction = endPoint - startPoint;
            if (direction.IsNullVector())
            {
                return null;
            }
            direction.Norm();

            // The edge midpoint and the normalized edge direction are the sample used to find each
            // face's inward direction, the concavity and the void directions.
            GeoPoint sample = MidPoint(startPoint, endPoint);
            GeoVector primaryNormal;
            if (!TryGetInwardDirectionOnFace(edge.PrimaryFace, edge, sample, direction, out primaryNormal))
            {
                return null;
            }

            GeoVector secondaryNormal;
            if (!TryGetInwardDirectionOnFace(edge.SecondaryFace, edge, sample, direction, out secondaryNormal))
            {
                return null;
            }

            if (!IsConcavePlanePlaneEdge(toRound, sample, primaryNormal, radius, secondaryNormal, radius))
            {
                return null;
            }

            GeoVector primaryInward;
            GeoVector secondaryInward;
            GeoPoint unusedSamplePoint;
            if (!TryGetPocketVoidDirections(
                    toRound,
                    sample,
                    primaryNormal,
                    radius,
                    secondaryNormal,
                    radius,
                    out primaryInward,
                    out secondaryInward,
                    out unusedSamplePoint))
            {
                return null;
            }

            double tangentialDistance;
            double theta;
            if (!TryGetPocketFilletDimensions(
                    primaryInward,
                    secondaryInward,
                    radius,
                    out tangentialDistance,
                    out theta))
            {
                return null;
            }

            // The fillet tangent lines lie tangentialDistance from the edge along each void
            // direction, at both ends. All four points must fall inside their face, so a fillet
            // reaching past either face is refused before any wedge is built.
            GeoPoint primaryStart = startPoint + tangentialDistance * primaryInward;
            GeoPoint secondaryStart = startPoint + tangentialDistance * secondaryInward;
            GeoPoint primaryEnd = endPoint + tangentialDistance * primaryInward;
            GeoPoint secondaryEnd = endPoint + tangentialDistance * secondaryInward;

            try
            {
                GeoPoint2D p1 = edge.PrimaryFace.Surface.PositionOf(primaryStart);
                GeoPoint2D p2 = edge.SecondaryFace.Surface.PositionOf(secondaryStart);
                GeoPoint2D p3 = edge.PrimaryFace.Surface.PositionOf(primaryEnd);
                GeoPoint2D p4 = edge.SecondaryFace.Surface.PositionOf(secondaryEnd);

                if (!edge.PrimaryFace.Area.Contains(p1, true) ||
                    !edge.SecondaryFace.Area.Contains(p2, true) ||
                    !edge.PrimaryFace.Area.Contains(p3, true) ||
                    !edge.SecondaryFace.Area.Contains(p4, true))
                {
                    return null;
                }
            }
            catch (Exception)
            {
                return null;
            }

            // The wedge is built from the edge end points, the two void directions and the
            // requested radius. The union result, null included, is returned.
            Shell wedgeShell = MakePocketFilletAddWedgeShell(
                startPoint,
                endPoint,
                primaryInward,
                secondaryInward,
                radius);

            if (wedgeShell == null)
            {
                return null;
            }



            Shell unionShape = TryUnionPocketWedge(toRound, wedgeShell);
            return unionShape;
        }

        /// <summary>
        /// Outputs the face plane's unit normal, flipped to point from the face's vertex center
        /// toward the center of the shell's extent box. A floor at z 0 with normal −z in a box
        /// centered at z 5 gets +z. If that computation throws, the unflipped normal is still
        /// returned with true.
        /// </summary>
        private static bool TryGetPrimaryFaceInward(
            Face primaryFace,
            Shell shell,
            out GeoVector inward)
        {
            inward = GeoVector.NullVector;

            if (primaryFace == null || shell == null)
            {
                return false;
            }

            Plane pPlane;
            if (!TryGetPlane(primaryFace, out pPlane))
            {
                return false;
            }

            inward = pPlane.Normal;
            if (inward.IsNullVector())
            {
                return false;
            }
            inward.Norm();

            try
            {
                GeoPoint faceCenter = CenterOfFaceVertices(primaryFace);
                GeoPoint shellCenter = shell.GetExtent(0.0).GetCenter();
                GeoVector toShell = shellCenter - faceCenter;
                if (!toShell.IsNullVector() && Dot(inward, toShell) < 0.0)
                {
                    inward = -inward;
                }
            }
            catch
            {
            }

            return true;
        }






        /// <summary>
        /// Tests whether face lies in plane. The unit normals must be parallel within |cos| ≥ 0.999
        /// in either sense, and the face plane's origin must lie within eps·1000 of plane along its
        /// normal.
        /// </summary>
        private static bool SamePlaneForIxviToChamfer(Face face, Plane plane)
        {
            if (face == null)
            {
                return false;
            }

            Plane facePlane;
            if (!TryGetPlane(face, out facePlane))
            {
                return false;
            }

            GeoVector fn = facePlane.Normal;
            GeoVector pn = plane.Normal;

            if (fn.IsNullVector() || pn.IsNullVector())
            {
                return false;
            }

            fn.Norm();
            pn.Norm();

            if (Math.Abs(fn * pn) < 0.999)
            {
                return false;
            }

            return Math.Abs(plane.ToLocal(facePlane.Location).z) < Precision.eps * 1000.0;
        }






        /// <summary>
        /// Finds the deepest shell vertex along inward, measured from topPoint. depth starts at 0,
        /// so vertices behind topPoint never count, and inward is not normalized here, so the value
        /// scales with its length. Returns true only for depth above eps; exceptions give false.
        /// </summary>
        private static bool TryGetShellDepthAlongDirection(
            Shell shell,
            GeoPoint topPoint,
            GeoVector inward,
            out double depth)
        {
            depth = 0.0;

            if (shell == null || inward.IsNullVector())
            {
                return false;
            }

            try
            {
                foreach (Vertex v in shell.Vertices)
                {
                    double d = Dot(v.Position - topPoint, inward);
                    if (d > depth)
                    {
                        depth = d;
                    }
                }

                return depth > Precision.eps;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Returns the midpoint of the edge: the average of its two vertex positions, taken in the
        /// face's orientation when a face is given. If that fails it uses the curve point at
        /// parameter 0.5, and otherwise the origin.
        /// </summary>
        private static GeoPoint EdgeMidPointOnFaceForIxviTo(
            Edge edge,
            Face face)
        {
            if (edge == null)
            {
                return GeoPoint.Origin;
            }

            try
            {
                Vertex a = (face != null) ? edge.StartVertex(face) : edge.Vertex1;
                Vertex b = (face != null) ? edge.EndVertex(face) : edge.Vertex2;

                if (a != null && b != null)
                {
                    return new GeoPoint(
                        (a.Position.x + b.Position.x) * 0.5,
                        (a.Position.y + b.Position.y) * 0.5,
                        (a.Position.z + b.Position.z) * 0.5);
                }
            }
            catch
            {
            }

            try
            {
                if (edge.Curve3D != null)
                {
                    return edge.Curve3D.PointAt(0.5);
                }
            }
            catch
            {
            }

            return GeoPoint.Origin;
        }

        /// <summary>
        /// Recognizes a four-edge loop on a planar face made of two ellipse edges and two other
        /// edges. It outputs both centers and radii, the unit center-line axis, the in-plane side
        /// direction and the face plane. Outputs are reset first, but a false return after the
        /// ellipses are read leaves centers and radii filled.
        /// </summary>
        private static bool TryAnalyzeCapsuleTopChain(
            Face primaryFace,
            Edge[] edges,
            out GeoPoint center0,
            out GeoPoint center1,
            out double radius0,
            out double radius1,
            out GeoVector axis,
            out GeoVector side,
            out Plane capsulePlane)
        {
            center0 = GeoPoint.Origin;
            center1 = GeoPoint.Origin;
            radius0 = 0.0;
            radius1 = 0.0;
            axis = GeoVector.NullVector;
            side = GeoVector.NullVector;
            capsulePlane = Plane.XYPlane;

            if (primaryFace == null)
            {
                return false;
            }

            if (edges == null || edges.Length < 4)
            {
                return false;
            }

            if (!TryGetPlane(primaryFace, out capsulePlane))
            {
                return false;
            }

            List<Ellipse> ellipses = new List<Ellipse>();
            List<Edge> linearEdges = new List<Edge>();

            for (int i = 0; i < edges.Length; ++i)
            {
                Edge edge = edges[i];
                if (edge == null || edge.Curve3D == null)
                {
                    return false;
                }

                if (edge.Curve3D is Ellipse ellipse)
                {
                    ellipses.Add(ellipse);
                    continue;
                }

                linearEdges.Add(edge);
            }

            if (ellipses.Count != 2 || linearEdges.Count != 2)
            {
                return false;
            }

            center0 = ellipses[0].Center;
            center1 = ellipses[1].Center;
            radius0 = ellipses[0].Radius;
            radius1 = ellipses[1].Radius;

            if (radius0 <= Precision.eps || radius1 <= Precision.eps)
            {
                return false;
            }

            // The axis runs from center0 to center1. Radii 5 and 2 with centers 3 apart are
            // rejected below because 3 ≤ |5 − 2| + eps; 4 apart would pass.
            axis = center1 - center0;
            double distance = axis.Length;
            if (axis.IsNullVector() || distance <= Precision.eps)
            {
                return false;
            }
            axis.Norm();

            // Liegt ein Kreis innerhalb des anderen, gibt es keine tangentiale Verbindung.
            if (distance <= Math.Abs(radius0 - radius1) + Precision.eps)
            {
                return false;
            }

            // side lies in the face plane, perpendicular to the axis. Its sign is then chosen to
            // point from the midpoint between the centers toward the first straight edge, and it
            // stays as computed if that probe throws.
            side = capsulePlane.Normal ^ axis;
            if (side.IsNullVector())
            {
                return false;
            }
            side.Norm();

            // side zur ersten geraden Kante hin orientieren
            try
            {
                GeoPoint probe = EdgeMidPointOnFaceForIxviTo(linearEdges[0], primaryFace);
                GeoPoint toCenter = new GeoPoint(
                    (center0.x + center1.x) * 0.5,
                    (center0.y + center1.y) * 0.5,
                    (center0.z + center1.z) * 0.5);
                if (Dot(probe - toCenter, side) < 0.0)
                {
                    side = -side;
                }
            }
            catch
            {
            }

            return true;
        }

        /// <summary>
        /// Builds a circular arc in plane about center from startAngle over sweepAngle, in radians
        /// as used by MakeTwoRadiusCapsulePath; a negative sweep runs the opposite way.
        /// </summary>
        private static Ellipse MakeCapsuleArc(
            Plane plane,
            GeoPoint center,
            double radius,
            double startAngle,
            double sweepAngle)
        {
            Ellipse arc = Ellipse.Construct();
            arc.SetArcPlaneCenterRadiusAngles(plane, center, radius, startAngle, sweepAngle);
            return arc;
        }

        /// <summary>
        /// Folds an angle into (−π, π] by whole turns. For example, 3π/2 becomes −π/2 and −π
        /// becomes π.
        /// </summary>
        private static double NormalizeAngleForIxviTo(double a)
        {
            while (a <= -Math.PI)
            {
                a += 2 * Math.PI;
            }

            while (a > Math.PI)
            {
                a -= 2 * Math.PI;
            }

            return a;
        }

        /// <summary>
        /// Builds a closed outline of two circles joined by their two outer tangent lines, with
        /// both centers shifted by translate. Returns null for non-positive radii, coincident
        /// centers, one circle inside the other, or near-internal tangency.
        /// </summary>
        private static Path MakeTwoRadiusCapsulePath(
            GeoPoint center0,
            GeoPoint center1,
            double radius0,
            double radius1,
            GeoVector axis,
            GeoVector side,
            GeoVector translate)
        {
            if (radius0 <= Precision.eps || radius1 <= Precision.eps)
            {
                return null;
            }

            GeoPoint c0 = center0 + translate;
            GeoPoint c1 = center1 + translate;

            GeoVector direction = c1 - c0;
            double distance = direction.Length;
            if (distance <= Precision.eps)
            {
                return null;
            }

            if (distance <= Math.Abs(radius0 - radius1) + Precision.eps)
            {
                // Ein Kreis liegt innerhalb des anderen: keine tangentiale Verbindung.
                return null;
            }

            GeoVector ex = direction.Normalized;
            // side becomes the in-plane perpendicular. Tangency needs it to be perpendicular to c1
            // − c0, which holds for the plane-normal × axis vector produced by
            // TryAnalyzeCapsuleTopChain.
            GeoVector ez = side;
            if (ez.IsNullVector())
            {
                return null;
            }
            ez.Norm();

            // Abstandsformel: cos(theta) = (r0-r1)/d.
            double cosTheta = (radius0 - radius1) / distance;
            // Worked example: r0 3, r1 1 and d 4 give cosθ 0.5, sinθ ≈ 0.866, θ 60°. The test
            // rejects near-internal tangency, where both tangent lines would merge.
            double sinTheta2 = 1.0 - cosTheta * cosTheta;
            if (sinTheta2 <= Precision.eps)
            {
                return null;
            }

            double sinTheta = Math.Sqrt(sinTheta2);

            // normal0 and normal1 are the unit normals each tangent line shares with both circles.
            // In the example, p1 − p0 = 3ex − 1.732ez, whose dot product with normal0 is 0, which
            // confirms tangency.
            GeoVector normal0 = cosTheta * ex + sinTheta * ez;
            GeoVector normal1 = cosTheta * ex - sinTheta * ez;

            GeoPoint p0 = c0 + radius0 * normal0;
            GeoPoint p1 = c1 + radius1 * normal0;
            GeoPoint p3 = c1 + radius1 * normal1;
            GeoPoint p4 = c0 + radius0 * normal1;

            // One frame at c0 serves both arcs, with angles measured from ex toward ez.
            Plane cp = new Plane(c0, ex, ez);

            // Winkel-Konvention: 0 entspricht Richtung ex von c0 nach c1.
            double angle0 = Math.Atan2(sinTheta, cosTheta);
            // angle0 is θ and angle1 is −θ in that frame: 60° and −60° in the example.
            double angle1 = Math.Atan2(-sinTheta, cosTheta);

            // Bogen um c0 laeuft von normal1 ueber -ex nach normal0 im Uhrzeigersinn.
            double positiveSweep = angle0 - angle1;
            if (positiveSweep < 0.0)
            {
                positiveSweep += 2 * Math.PI;
            }
            // In the example positiveSweep is 120°. The arc at c0 sweeps −240° from −60° to 60°
            // through −ex, and the arc at c1 sweeps −120° from 60° to −60° through ex.
            double sweepAngle0 = -(2 * Math.PI - positiveSweep);

            // Bogen um c1 laeuft von normal0 ueber ex nach normal1 im Uhrzeigersinn.
            double sweepAngle1 = -positiveSweep;

            // The four curves join head to tail: p0→p1, around c1 to p3, p3→p4, then around c0
            // back to p0, so the path closes on itself.
            ICurve c = Line.TwoPoints(p0, p1);
            ICurve arc1 = MakeCapsuleArc(cp, c1, radius1, angle0, sweepAngle1);
            ICurve h = Line.TwoPoints(p3, p4);
            ICurve arc0 = MakeCapsuleArc(cp, c0, radius0, angle1, sweepAngle0);

            Path result = Path.Construct();
            result.Set(new ICurve[] { c, arc1, h, arc0 });
            return result;
        }

    }
}
