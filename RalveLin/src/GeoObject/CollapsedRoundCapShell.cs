/*
 * Recognizes a shell shaped like a cylindrical cup: a planar opening, a cylindrical wall, a flat
 * inner floor and toroidal rounding. It derives the inner join circle that offsetting the shell by
 * a given thickness should produce, then checks that a result solid actually contains that join.
 * TryDescribe holds all the shape tests and computes the join center, inward axis and inner
 * radius. CanCreate and HasOffsetJoin both run it first, so they accept exactly the same inputs.
 * Both use the tolerance max(Precision.eps, thickness * 1e-7).
 */
namespace RalveLin.GeoObject;

using System;

internal static class CollapsedRoundCapShell
{
    /// <summary>
    /// True only when TryDescribe accepts the inputs; the derived values are thrown away.
    /// </summary>
    internal static bool CanCreate(Shell source, Face opening, double thickness)
    {
        return TryDescribe(source, opening, thickness,
            out GeoPoint _, out GeoVector _, out double _);
    }

    /// <summary>
    /// Sums the angle of each qualifying circular edge of the result's single shell and reports
    /// whether the pieces close a full turn.
    /// </summary>
    internal static bool HasOffsetJoin(Shell source, Face opening, double thickness, Solid? result)
    {
        // A null result or a result without exactly one shell fails here, because the
        // null-propagated length is not equal to 1.
        if (result?.Shells?.Length != 1
            || !TryDescribe(source, opening, thickness, out GeoPoint jc, out GeoVector inward, out double innerRadius))
        {
            return false;
        }

        double tol = Math.Max(Precision.eps, thickness * 1e-7);
        double joinAngle = 0;

        // A join edge must lie on the derived join circle, separate a plane from a cylinder of the
        // inner radius, and meet the orientation tests below.
        foreach (Edge edge in result!.Shells![0].Edges)
        {
            if (edge.Curve3D is not Ellipse join || !join.IsCircle)
            {
                continue;
            }

            bool sameCenter = join.Center.Distance(jc) <= tol;
            bool sameRadius = Math.Abs(join.Radius - innerRadius) <= tol;
            if (!sameCenter || !sameRadius)
            {
                continue;
            }

            // The planar face may be either the primary or the secondary face of the edge, so the
            // roles are swapped when the primary one is not planar.
            Face? bottom = edge.PrimaryFace;
            Face? side = edge.SecondaryFace;
            if (bottom?.Surface is not PlaneSurface)
            {
                bottom = edge.SecondaryFace;
                side = edge.PrimaryFace;
            }

            // The plane must pass through the join center along the axis, measured as the distance
            // of its location from jc along inward.
            if (bottom?.Surface is not PlaneSurface plane || side?.Surface is not CylindricalSurface cylinder
                || Math.Abs(cylinder.RadiusX - innerRadius) > tol
                || Math.Abs((plane.Location - jc) * inward) > tol)
            {
                continue;
            }

            // The 0.99999999 dot-product bound requires the plane normal to be almost exactly
            // opposite to inward.
            bool normalOutward = plane.Normal.Normalized * inward <= -0.99999999;
            if (!normalOutward)
            {
                continue;
            }

            // The cylinder normal is sampled at the curve midpoint; it must point back toward the
            // axis, against the radial direction.
            GeoPoint mid = join.PointAt(0.5);
            GeoVector radial = mid - jc;
            GeoVector cylinderNormal = cylinder.GetNormal(cylinder.PositionOf(mid)).Normalized;
            bool radialInward = cylinderNormal * radial.Normalized <= -0.99999999;
            if (radialInward)
            {
                // Arc length divided by radius gives the swept angle; for example, two half-circle
                // edges with inner radius 8 have length 8π each and add π each.
                joinAngle += edge.Curve3D.Length / innerRadius;
            }
        }

        // The 1e-6 bound allows a closed circle split into any number of arcs.
        return Math.Abs(joinAngle - 2 * Math.PI) < 1e-6;
    }

    /// <summary>
    /// The out values are reset first, so every early false return leaves them at origin, null
    /// vector and zero.
    /// </summary>
    private static bool TryDescribe(Shell source, Face opening, double thickness,
        out GeoPoint joinCenter, out GeoVector inward, out double innerRadius)
    {
        joinCenter = GeoPoint.Origin;
        inward = GeoVector.NullVector;
        innerRadius = 0;

        if (source == null || opening == null || thickness <= 0
            || !double.IsFinite(thickness) || opening.Surface is not PlaneSurface plane
            || opening.HoleCount != 0 || opening.OutlineEdges.Length == 0)
        {
            return false;
        }

        double tol = Math.Max(Precision.eps, thickness * 1e-7);
        // The axis points into the cup, against the opening plane's normal.
        inward = -plane.Normal.Normalized;
        // The first outline edge chooses the wall cylinder; the loop at 110 then checks every
        // outline edge against it.
        Face? cylindricalBottom = opening.OutlineEdges[0].OtherFace(opening);
        if (cylindricalBottom?.Surface is not CylindricalSurface spine
            || spine.RadiusX <= thickness + tol || !Precision.SameDirection(spine.Axis, inward, false))
        {
            return false;
        }

        // Projects the opening plane's location onto the cylinder axis, giving the axis point that
        // lies in the opening plane.
        GeoPoint bottomCenter = spine.Location + (plane.Location - spine.Location) * inward * inward;
        double depth = 0;
        // Depth is the largest axial distance of any source vertex past the opening, starting from
        // zero.
        foreach (Vertex vertex in source.Vertices)
        {
            depth = Math.Max(depth, (vertex.Position - bottomCenter) * inward);
        }

        if (depth <= thickness + tol)
        {
            return false;
        }

        // Example: wall radius 10, thickness 2 and depth 15 give an inner radius of 8 and a join
        // center 13 along the axis.
        innerRadius = spine.RadiusX - thickness;
        joinCenter = bottomCenter + (depth - thickness) * inward;
        foreach (Edge edge in opening.OutlineEdges)
        {
            if (edge.Curve3D is not Ellipse circle || !circle.IsCircle
                || Math.Abs(circle.Radius - spine.RadiusX) > tol)
            {
                return false;
            }

            bool translatedPlanarLip = circle.Center.Distance(bottomCenter) <= tol
                && edge.OtherFace(opening)?.Surface is CylindricalSurface;
            if (!translatedPlanarLip)
            {
                return false;
            }
        }

        // The counter named cylindrical counts planar faces; the shape is accepted only when
        // exactly one of them is the floor.
        int cylindrical = 0;
        int rounded = 0;
        foreach (Face face in source.Faces)
        {
            if (face == opening)
            {
                continue;
            }

            if (face.HoleCount != 0)
            {
                return false;
            }

            if (face.Surface is PlaneSurface planar)
            {
                cylindrical++;
                // A second planar face fails at once because the counter is no longer 1; the floor
                // must face inward and lie at the full depth.
                bool bottom = cylindrical == 1 && planar.Normal.Normalized * inward >= 0.99999999
                    && Math.Abs((planar.Location - bottomCenter) * inward - depth) <= tol;
                if (!bottom)
                {
                    return false;
                }

                // With the numbers above, the floor's edges must be circles of radius 8 centered
                // at depth 15.
                foreach (Edge edge in face.OutlineEdges)
                {
                    if (edge.Curve3D is not Ellipse circle || !circle.IsCircle
                        || Math.Abs(circle.Radius - innerRadius) > tol
                        || circle.Center.Distance(bottomCenter + depth * inward) > tol)
                    {
                        return false;
                    }
                }
            }
            else if (face.Surface is CylindricalSurface cylinder)
            {
                // Wall faces must share the spine's axis and have both radii equal to the wall
                // radius.
                if (!Precision.SameDirection(cylinder.Axis, inward, false)
                    || Geometry.DistPL(cylinder.Location, bottomCenter, inward) > tol
                    || Math.Abs(cylinder.RadiusX - spine.RadiusX) > tol
                    || Math.Abs(cylinder.RadiusY - spine.RadiusX) > tol)
                {
                    return false;
                }

                // Wall vertices must stay between the opening and the start of the rounding, 0 to
                // 13 in the example.
                foreach (Vertex vertex in face.Vertices)
                {
                    double axial = (vertex.Position - bottomCenter) * inward;
                    if (axial < -tol || axial > depth - thickness + tol)
                    {
                        return false;
                    }
                }
            }
            else if (face.Surface is ToroidalSurface torus)
            {
                rounded++;
                // A rounding torus sits at the join center, with major radius equal to the inner
                // radius and minor radius equal to the thickness.
                if (torus.Location.Distance(joinCenter) > tol
                    || !Precision.SameDirection(torus.Axis, inward, false)
                    || Math.Abs(torus.MajorRadius - innerRadius) > tol
                    || Math.Abs(torus.MinorRadius - thickness) > tol)
                {
                    return false;
                }

                // Offsetting inward by the thickness must shrink the tube to zero radius, so the
                // rounding collapses onto the join circle.
                var centerline = torus.GetOffsetSurface(-thickness);
                if (centerline is not ToroidalSurface center
                    || center.MinorRadius > tol)
                {
                    return false;
                }

                GeoVector xAxis = torus.XAxis;
                GeoVector yAxis = torus.YAxis;
                GeoVector zAxis = torus.ZAxis;
                // The torus axes must have equal lengths and be mutually orthogonal, so the
                // parameter space is not sheared or scaled unevenly.
                if (Math.Abs(xAxis.Length - yAxis.Length) > tol
                    || Math.Abs(xAxis.Length - zAxis.Length) > tol
                    || Math.Abs(xAxis.Normalized * yAxis.Normalized) > 1e-8
                    || Math.Abs(xAxis.Normalized * zAxis.Normalized) > 1e-8
                    || Math.Abs(yAxis.Normalized * zAxis.Normalized) > 1e-8)
                {
                    return false;
                }

                // The face must span a quarter turn in v, which is the arc from the wall to the
                // floor.
                BoundingRect uv = face.Domain;
                if (Math.Abs(uv.Height - Math.PI / 2) > 1e-8)
                {
                    return false;
                }

                // Start, middle and end of that arc are sampled at mid-u; in the example each
                // point must lie 13 to 15 along the axis and 8 to 10 from it.
                foreach (double v in new[] { uv.Bottom, (uv.Bottom + uv.Top) / 2, uv.Top })
                {
                    GeoPoint sample = torus.PointAt(
                        new GeoPoint2D((uv.Left + uv.Right) / 2, v));
                    double axial = (sample - joinCenter) * inward;
                    double radius = Geometry.DistPL(sample, joinCenter, inward);
                    if (axial < -tol || axial > thickness + tol
                        || radius < innerRadius - tol
                        || radius > spine.RadiusX + tol)
                    {
                        return false;
                    }
                }
            }
            else
            {
                // Any other surface type rejects the shell.
                return false;
            }
        }

        return cylindrical == 1 && rounded > 0;
    }
}
