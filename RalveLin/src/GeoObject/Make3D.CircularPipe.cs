/*
 * Builds a solid pipe by sweeping a circular profile along a path, trying constructions from most
 * exact to most general. TryMakeCircularPipe checks the profile through TryGetCircularProfile and
 * derives one seam direction. It then tries, in order, a straight cylinder, an exact elbow of
 * cylinders around one torus, a mitered chain of cylinder patches for open polylines, and finally
 * a general swept surface. Faces are turned outward with OrientCircularPipeFace and sewn into one
 * shell, with caps built from circles or from the sweep's boundary. GetSweepPathParts,
 * ShouldUseContinuousSweepPath and AddSweepPathPart prepare sweep paths and cut long B-splines
 * into pieces.
 */
using RalveLin.Curve2D;
using RalveLin.Shapes;
using System;
using System.Collections.Generic;

namespace RalveLin.GeoObject
{
    // This is the class for three-dimensional construction functions (MakePipe, MakeCuboid, etc..)
    public partial class Make3D
    {
        /// <summary>
        /// Returns false when either path is null, the profile is not a full circle, or the path
        /// has no usable start or end tangent. Otherwise the first builder that succeeds wins, and
        /// its object gets project defaults when a project is given. The general sweep at the end
        /// can still return true with an unsewn shell instead of a solid.
        /// </summary>
        private static bool TryMakeCircularPipe(Path profilePath, Path alongPath, Project project, out IGeoObject result)
        {
            result = null;
            if (profilePath == null || alongPath == null) return false;

            double radius;
            Plane profilePlane;
            // The profile must be one or more concentric, equal-radius, parallel circle arcs whose
            // sweeps add up to a full turn.
            if (!TryGetCircularProfile(profilePath, out radius, out profilePlane)) return false;

            ICurve along = alongPath;
            if (along == null || along.IsSingular) return false;
            GeoVector startDirection = along.StartDirection;
            GeoVector endDirection = along.EndDirection;
            // A zero tangent would leave the seam projection below and the cap orientation with no
            // direction.
            if (startDirection.IsNullVector() || endDirection.IsNullVector()) return false;
            startDirection.Norm();
            endDirection.Norm();

            GeoVector seam = profilePlane.DirectionX;
            // Removes the start-tangent part of the profile's X axis, so the seam is perpendicular
            // to the path. Example: X (1,0,0) and tangent (0.6,0.8,0) give a dot product of 0.6,
            // so the seam becomes (0.64,-0.48,0), whose dot product with the tangent is 0.
            seam = seam - seam * startDirection * startDirection;
            // The projection is zero when the profile X axis is parallel to the tangent, so any
            // vector perpendicular to the tangent is used instead.
            if (seam.IsNullVector())
            {
                GeoVector normal2;
                startDirection.ArbitraryNormals(out seam, out normal2);
            }
            seam.Norm();


            Solid straightPipe;
            if (TryMakeStraightCircularPipe(profilePath, alongPath, radius, profilePlane, seam, out straightPipe))
            {
                if (project != null) project.SetDefaults(straightPipe);
                result = straightPipe;
                return true;
            }

            Solid elbowPipe;
            if (TryMakeAnalyticElbowPipe(profilePath, alongPath, radius, profilePlane, out elbowPipe))
            {
                if (project != null) project.SetDefaults(elbowPipe);
                result = elbowPipe;
                return true;
            }

            List<Line> linearParts = new List<Line>();
            // Mitering needs an open path made only of lines, at least two of them.
            // CollectLinearPipeParts may leave a partly filled list when it fails, but the list is
            // then not used.
            if (!alongPath.IsClosed && CollectLinearPipeParts(alongPath, linearParts) && linearParts.Count > 1)
            {
                result = MakeMiteredCircularPipe(profilePath, linearParts, radius, profilePlane, seam);
                if (result != null && project != null) project.SetDefaults(result);
                return true;
            }
            // From here on, the sweep profile is rebuilt as a circle at the path start,
            // perpendicular to the start tangent. It does not matter where the given profile
            // circle lay.
            Ellipse profileCenterline = MakePipeCircle(along.StartPoint, startDirection, seam, radius);
            if (profileCenterline == null) return false;

            GeneralSweptCurve sweptSurface;
            Face sweptSide1, sweptSide2;
            try
            {
                sweptSurface = new GeneralSweptCurve(profileCenterline, along, GeoVector.NullVector);
                // The side is split in two faces, u in [0,0.5] and [0.5,1] over the whole path v
                // in [0,1]. Each face therefore ends in half circles, which match the two-part cap
                // boundaries built next.
                sweptSide1 = Face.MakeFace(
                    sweptSurface.Clone(),
                    new RalveLin.Shapes.SimpleShape(RalveLin.Shapes.Border.MakeRectangle(0.0, 0.5, 0.0, 1.0)));
                sweptSide2 = Face.MakeFace(
                    sweptSurface.Clone(),
                    new RalveLin.Shapes.SimpleShape(RalveLin.Shapes.Border.MakeRectangle(0.5, 1.0, 0.0, 1.0)));
            }
            catch { return false; }
            if (sweptSide1 == null || sweptSide2 == null) return false;
            sweptSide1.UserData.Add("RalveLin.MakePipe.CircularPipeSide", true);
            sweptSide2.UserData.Add("RalveLin.MakePipe.CircularPipeSide", true);

            // Caps at path parameters 0 and 1 take their boundary from the sweep surface itself,
            // so their edges lie on the side faces' edges.
            Face cap1 = MakePipeCapFromSweepBoundary(sweptSurface, 0.0);
            Face cap2 = MakePipeCapFromSweepBoundary(sweptSurface, 1.0);
            if (cap1 == null || cap2 == null) return false;

            // For each side face, outward means from the path midpoint toward the surface point at
            // the middle of that face's parameter square.
            if (!OrientCircularPipeFace(sweptSide1, new GeoPoint2D(0.25, 0.5),
                sweptSide1.Surface.PointAt(new GeoPoint2D(0.25, 0.5)) - along.PointAt(0.5)))
                return false;
            if (!OrientCircularPipeFace(sweptSide2, new GeoPoint2D(0.75, 0.5),
                sweptSide2.Surface.PointAt(new GeoPoint2D(0.75, 0.5)) - along.PointAt(0.5)))
                return false;
            // The start cap must face against the start tangent, and the end cap along the end
            // tangent.
            if (!OrientCircularPipeFace(cap1, cap1.Area.GetSomeInnerPoint(), -startDirection)) return false;
            if (!OrientCircularPipeFace(cap2, cap2.Area.GetSomeInnerPoint(), endDirection)) return false;

            Face[] faces = new Face[] { sweptSide1, sweptSide2, cap1, cap2 };

            // Sewing first passes NaN as the tolerance, then retries with radius*1e-7 and
            // radius*1e-5, never below Precision.eps. Example: radius 10 gives 1e-6 and then 1e-4,
            // if eps is smaller.
            Shell[] shells = SewFacesWithKnownOutwardOrientation(faces, double.NaN);
            if (shells.Length != 1) shells = SewFacesWithKnownOutwardOrientation(faces, Math.Max(Precision.eps, radius * 1e-7));
            if (shells.Length != 1) shells = SewFacesWithKnownOutwardOrientation(faces, Math.Max(Precision.eps, radius * 1e-5));
            if (shells.Length == 1)
            {
                Solid solid = Solid.Construct();
                solid.SetShell(shells[0]);
                solid.UserData.Add("RalveLin.MakePipe.CircularPipe", true);
                if (project != null) project.SetDefaults(solid);
                result = solid;
                return true;
            }

            // When no tolerance yields exactly one shell, the four faces are returned as a loose
            // shell rather than a solid.
            Shell fallbackShell = Shell.Construct();
            fallbackShell.SetFaces(faces);
            fallbackShell.UserData.Add("RalveLin.MakePipe.CircularPipe", true);
            if (project != null) project.SetDefaults(fallbackShell);
            result = fallbackShell;
            return true;
        }

        /// <summary>
        /// Succeeds only when every guide part is a line and all of them run forward along one
        /// axis. The profile must also be perpendicular to that axis and centred on the guide
        /// segment.
        /// </summary>
        private static bool TryMakeStraightCircularPipe(Path profile, Path guide, double radius, Plane profilePlane, GeoVector seam, out Solid result)
        {
            result = null;
            ICurve[] parts = guide.Curves;
            if (parts.Length == 0 || Array.Exists(parts, part => !(part is Line))) return false;

            GeoVector axis = guide.EndPoint - guide.StartPoint;
            double length = axis.Length;
            // A length or radius at or below eps, or one that is not finite, would give a
            // degenerate cylinder.
            if (!double.IsFinite(length) || length <= Precision.eps || !double.IsFinite(radius) || radius <= Precision.eps)
            {
                return false;
            }
            GeoVector direction = axis / length;
            // The cross product gives the sine of the tilt between the profile normal and the
            // axis. Times the radius, this is the tilt's drift at the rim, which must stay within
            // eps. Example: radius 100 allows a sine of at most eps/100.
            if (!Precision.SameDirection(profilePlane.Normal, direction, false) ||
                (profilePlane.Normal.Normalized ^ direction).Length * radius > Precision.eps)
            {
                return false;
            }

            GeoPoint profileCenter = ((Ellipse)profile.Curves[0]).Center;
            // Projects the profile centre onto the axis. The station must lie between 0 and
            // length, and the centre must lie on the axis line within eps.
            double profileStation = (profileCenter - guide.StartPoint) * direction;
            if (profileStation < -Precision.eps || profileStation > length + Precision.eps ||
                (profileCenter | guide.StartPoint + profileStation * direction) > Precision.eps)
            {
                return false;
            }

            GeoPoint nextStart = guide.StartPoint;
            // Every part must start where the previous one ended, advance along the direction and
            // end on the axis, so parts that turn back or step sideways are rejected.
            foreach (ICurve part in parts)
            {
                if (!Precision.IsEqual(nextStart, part.StartPoint) || (part.EndPoint - part.StartPoint) * direction <= Precision.eps)
                {
                    return false;
                }
                double partEnd = (part.EndPoint - guide.StartPoint) * direction;
                if ((part.EndPoint | guide.StartPoint + partEnd * direction) > Precision.eps) return false;
                nextStart = part.EndPoint;
            }

            // The cylinder always runs from the guide start over the whole axis, with radius*seam
            // as its angle-zero radial vector, wherever the profile lay.
            result = MakeCylinder(guide.StartPoint, radius * seam, axis);
            return result != null;
        }

        /// <summary>
        /// Handles open paths made of lines and exactly one circular arc of at most a half turn.
        /// The pipe radius must be smaller than the bend radius; otherwise the torus would
        /// self-intersect. The profile must sit perpendicular at the guide start or at the guide
        /// end. Any failure returns false so the caller can try the next builder.
        /// </summary>
        private static bool TryMakeAnalyticElbowPipe(Path profile, Path guide, double radius, Plane profilePlane,
            out Solid result)
        {
            result = null;
            ICurve[] parts = guide.Curves;
            if (guide.IsClosed || parts.Length == 0 ||
                Array.Exists(parts, p => !(p is Line) && !(p is Ellipse)))
            {
                return false;
            }

            Ellipse[] arcs = Array.ConvertAll(
                Array.FindAll(parts, p => p is Ellipse),
                p => (Ellipse)p);
            if (arcs.Length != 1 || !arcs[0].IsCircle)
            {
                return false;
            }

            Ellipse arc = arcs[0];
            double sweep = Math.Abs(arc.SweepParameter);
            double bendRadius = arc.Radius;
            if (sweep <= Precision.eps ||
                sweep > Math.PI ||
                radius >= bendRadius - Precision.eps)
            {
                return false;
            }

            int arcIndex = Array.IndexOf(parts, arc);
            GeoVector startTangent = arc.StartDirection.Normalized;
            GeoVector endTangent = arc.EndDirection.Normalized;
            GeoPoint profileCenter = ((Ellipse)profile.Curves[0]).Center;
            bool startCap = Precision.IsEqual(profileCenter, guide.StartPoint) &&
                (profilePlane.Normal.Normalized ^ startTangent).Length * radius <= Precision.eps;
            bool endCap = Precision.IsEqual(profileCenter, guide.EndPoint) &&
                (profilePlane.Normal.Normalized ^ endTangent).Length * radius <= Precision.eps;
            if (!startCap && !endCap) return false;

            // Parts must be contiguous. Each line before the arc must be parallel to the arc's
            // start tangent, point forward along it and pass through the arc start. Lines after
            // the arc are checked against the end tangent and the arc end. Any other case reaches
            // the final return false.
            for (int i = 0; i < parts.Length; i++)
            {
                if (i > 0 && !Precision.IsEqual(parts[i - 1].EndPoint, parts[i].StartPoint)) return false;
                if (i == arcIndex) continue;

                GeoVector tangent = i < arcIndex ? startTangent : endTangent;
                GeoPoint junction = i < arcIndex ? arc.StartPoint : arc.EndPoint;
                GeoVector partDirection = parts[i].EndPoint - parts[i].StartPoint;
                if (!(partDirection * tangent <= Precision.eps))
                {
                    GeoVector planeNormal = partDirection.Normalized ^ tangent;
                    if (!(planeNormal.Length > 1e-10) &&
                        !((parts[i].StartPoint - junction ^ tangent).Length > Precision.eps) &&
                        !((parts[i].EndPoint - junction ^ tangent).Length > Precision.eps))
                    {
                        continue;
                    }
                }
                return false;
            }

            try
            {
                // The start radial and the start tangent span the bend plane, and their cross
                // product is the bend plane normal. These three vectors frame the torus.
                GeoVector startRadial = (arc.StartPoint - arc.Center).Normalized;
                GeoVector startSeam = startRadial ^ startTangent;
                GeoVector startNormal = startSeam.Normalized;
                GeoVector endRadial = (arc.EndPoint - arc.Center).Normalized;

                List<Face> faces = new List<Face>();
                // Adds two half-cylinder faces, u in [0,π] and [π,2π], over the segment length.
                // Each is turned outward by comparing its normal with the vector from the axis
                // point at the sample station to the surface point.
                Action<GeoPoint, GeoPoint, GeoVector> addCylinder = (start, end, seam) =>
                {
                    GeoVector axis = (end - start).Normalized;
                    CylindricalSurface surface = new CylindricalSurface(start, radius * seam,
                        radius * (axis ^ seam), axis);
                    for (int i = 0; i < 2; i++)
                    {
                        Face side = Face.MakeFace(surface.Clone(),
                            new RalveLin.Shapes.SimpleShape(Border.MakeRectangle(i * Math.PI,
                                (i + 1) * Math.PI, 0.0, start.Distance(end))));
                        GeoPoint2D sample = side.Area.GetExtent().GetCenter();
                        OrientCircularPipeFace(side, sample, side.Surface.PointAt(sample) -
                            (start + sample.y * axis));
                        faces.Add(side);
                    }
                };

                // All lines before the arc are collinear, so one cylinder from the guide start to
                // the arc start covers them. The same holds after the arc.
                if (arcIndex > 0) addCylinder(guide.StartPoint, arc.StartPoint, startRadial);

                ToroidalSurface bendSurface = new ToroidalSurface(arc.Center, startRadial, startTangent,
                    startNormal, bendRadius, radius);
                for (int i = 0; i < 2; i++)
                {
                    Face bend = Face.MakeFace(bendSurface.Clone(),
                        new RalveLin.Shapes.SimpleShape(Border.MakeRectangle(0.0, sweep,
                            i * Math.PI, (i + 1) * Math.PI)));
                    BoundingRect extent = bend.Area.GetExtent();
                    GeoPoint2D sample = extent.GetCenter();
                    // Point on the bend centreline at torus angle sample.x, measured from the
                    // start radial toward the start tangent. The vector from it to the surface
                    // point points outward.
                    GeoPoint profileStation = arc.Center + bendRadius *
                        (Math.Cos(sample.x) * startRadial + Math.Sin(sample.x) * startTangent);
                    OrientCircularPipeFace(bend, sample, bend.Surface.PointAt(sample) - profileStation);
                    faces.Add(bend);
                }

                if (arcIndex < parts.Length - 1) addCylinder(arc.EndPoint, guide.EndPoint, endRadial);

                // Caps use the radial at each arc end as their seam direction.
                Face startFace = MakePipeCap(guide.StartPoint, startTangent, startRadial, radius);
                Face endFace = MakePipeCap(guide.EndPoint, endTangent, endRadial, radius);
                if (startFace == null || endFace == null) return false;
                OrientCircularPipeFace(startFace, startFace.Area.GetSomeInnerPoint(), -startTangent);
                OrientCircularPipeFace(endFace, endFace.Area.GetSomeInnerPoint(), endTangent);
                faces.Add(startFace);
                faces.Add(endFace);

                // A single tolerance is used, and the shell must pass strict validation; otherwise
                // this builder reports failure.
                Shell[] shells = SewFacesWithKnownOutwardOrientation(faces.ToArray(), Precision.eps);
                string error;
                if (shells.Length != 1 || !BRepDiagnostics.ValidateShellStrict(shells[0], Precision.eps, out error))
                {
                    return false;
                }

                result = Solid.MakeSolid(shells[0]);
                return result != null;
            }
            catch (ApplicationException)
            {
                return false;
            }
        }

        /// <summary>
        /// Flattens lines, paths and polylines into plain lines, recursing through nested paths. It
        /// returns false on the first curve of any other kind.
        /// </summary>
        private static bool CollectLinearPipeParts(ICurve curve, List<Line> parts)
        {
            Line line = curve as Line;
            if (line != null)
            {
                parts.Add(line);
                return true;
            }

            Path path = curve as Path;
            if (path != null)
            {
                foreach (ICurve child in path.Curves)
                {
                    if (!CollectLinearPipeParts(child, parts)) return false;
                }
                return true;
            }

            Polyline polyline = curve as Polyline;
            if (polyline != null)
            {
                foreach (ICurve child in ((ICurve)polyline).SubCurves)
                {
                    if (!CollectLinearPipeParts(child, parts)) return false;
                }
                return true;
            }
            return false;
        }

        /// <summary>
        /// Builds one cylinder per line, each cut at its ends by miter planes. Returns null when
        /// segments are degenerate, disconnected, reverse direction, miters overlap within a
        /// segment, or non-adjacent segments may collide. It also returns null when sewing or
        /// strict validation fails.
        /// </summary>
        private static Solid MakeMiteredCircularPipe(Path profile, List<Line> parts,
            double radius, Plane profilePlane, GeoVector seam)
        {
            int count = parts.Count;
            GeoVector[] directions = new GeoVector[count];
            GeoVector[] tangents = new GeoVector[count + 1];
            for (int i = 0; i < count; i++)
            {
                GeoVector direction = parts[i].EndPoint - parts[i].StartPoint;
                if (!double.IsFinite(direction.Length) || direction.Length <= Precision.eps) return null;
                if (i > 0 && !Precision.IsEqual(parts[i - 1].EndPoint, parts[i].StartPoint)) return null;
                directions[i] = direction.Normalized;
                if (i > 0)
                {
                    // The miter plane normal at an inner corner is the bisector of the two unit
                    // directions. Example: (1,0,0) and (0,1,0) give (0.707,0.707,0). A full
                    // reversal sums to zero and is rejected.
                    GeoVector corner = directions[i - 1] + directions[i];
                    if (corner.IsNullVector()) return null;
                    tangents[i] = corner.Normalized;
                }
            }
            // The two path ends use the segment direction as cut normal, so those cuts are square.
            tangents[0] = directions[0];
            tangents[count] = directions[count - 1];

            GeoPoint profileCenter = ((Ellipse)profile.Curves[0]).Center;
            bool startCap = Precision.IsEqual(profileCenter, parts[0].StartPoint) &&
                (profilePlane.Normal.Normalized ^ directions[0]).Length * radius <= Precision.eps;
            bool endCap = Precision.IsEqual(profileCenter, parts[count - 1].EndPoint) &&
                (profilePlane.Normal.Normalized ^ directions[count - 1]).Length * radius <= Precision.eps;
            if (!startCap && !endCap) return null;

            // Neighbouring segments share a miter, so only pairs at least two apart are tested for
            // overlap.
            for (int first = 0; first < count; first++)
            {
                for (int second = first + 2; second < count; second++)
                {
                    if (!MiteredPipePartsSeparated(parts[first], directions[first], tangents[first], tangents[first + 1],
                        parts[second], directions[second], tangents[second], tangents[second + 1], radius))
                    {
                        return null;
                    }
                }
            }

            List<Face> faces = new List<Face>();
            Face startFace = MakePipeCap(parts[0].StartPoint, directions[0], seam, radius);
            if (startFace == null || !OrientCircularPipeFace(startFace,
                startFace.Area.GetSomeInnerPoint(), -directions[0])) return null;
            faces.Add(startFace);

            for (int item = 0; item < count; item++)
            {
                GeoPoint start = parts[item].StartPoint;
                GeoVector axis = directions[item];
                GeoVector x = radius * seam;
                GeoVector y = radius * (axis ^ seam);
                double length = parts[item].Length;
                // A point at angle θ on the cylinder lies on a cut plane when its station is
                // a·cosθ + b·sinθ. Example: radius 5 with a 90° corner at the end gives a2 = -5
                // and b2 = 0.
                double a1 = -(tangents[item] * x) / (tangents[item] * axis);
                double b1 = -(tangents[item] * y) / (tangents[item] * axis);
                double a2 = -(tangents[item + 1] * x) / (tangents[item + 1] * axis);
                double b2 = -(tangents[item + 1] * y) / (tangents[item + 1] * axis);
                // The largest gap between the two cut curves is the amplitude of their difference.
                // The segment must be longer than this, or the cuts would cross; with the square
                // start above, the offset is 5, so length must exceed 5.
                double maximumOffset = Math.Sqrt((a2 - a1) * (a2 - a1) + (b2 - b1) * (b2 - b1));
                if (!double.IsFinite(maximumOffset) || length - maximumOffset <= Precision.eps) return null;

                CylindricalSurface surface = new CylindricalSurface(start, x, y, axis);
                for (int patch = 0; patch < 2; patch++)
                {
                    double startAngle = patch * Math.PI;
                    // Each half patch is bounded by the start cut, a straight line along the
                    // cylinder, the reversed end cut and a line back. Each 3D edge is paired with
                    // its matching curve in (angle, station) space.
                    ICurve2D start1 = MakePipeMiterPCurve(startAngle, 0.0, a1, b1);
                    ICurve2D end1 = MakePipeMiterPCurve(startAngle, length, a2, b2);
                    ICurve start2 = MakePipeMiterArc(start, axis, x, y, tangents[item], startAngle);
                    ICurve end2 = MakePipeMiterArc(parts[item].EndPoint, axis, x, y, tangents[item + 1], startAngle);
                    Line start3 = Line.Construct();
                    start3.SetTwoPoints(start2.EndPoint, end2.EndPoint);
                    Line end3 = Line.Construct();
                    end3.SetTwoPoints(end2.StartPoint, start2.StartPoint);
                    ICurve2D end1r = new Line2D(start1.EndPoint, end1.EndPoint);
                    ICurve2D start1r = new Line2D(end1.StartPoint, start1.StartPoint);
                    end2.Reverse();
                    end1.Reverse();
                    Face face = Face.Construct();
                    Edge[] edges = new Edge[]
                    {
                        new Edge((IGeoObject)face, start2, face, start1, true),
                        new Edge((IGeoObject)face, (ICurve)start3, face, end1r, true),
                        new Edge((IGeoObject)face, end2, face, end1, true),
                        new Edge((IGeoObject)face, (ICurve)end3, face, start1r, true)
                    };
                    face.Set(surface.Clone(), edges, (Edge[][])null, false, true);
                    face.OrientedOutward = true;
                    faces.Add(face);
                }

                if (item + 1 < count)
                {
                    // The angle-zero point on this segment's end miter is the end point plus x +
                    // a2·axis. Projecting that offset perpendicular to the next segment makes the
                    // next cylinder's angle zero start at the same point of the shared miter
                    // curve.
                    GeoVector nextSeam = x + (a2 * axis);
                    GeoVector adjusted = nextSeam - nextSeam * directions[item + 1] * directions[item + 1];
                    seam = adjusted.Normalized;
                }
            }

            // The end cap uses the seam carried along through all segments.
            Face endCapFace = MakePipeCap(parts[count - 1].EndPoint, directions[count - 1], seam, radius);
            if (endCapFace == null || !OrientCircularPipeFace(endCapFace,
                endCapFace.Area.GetSomeInnerPoint(), directions[count - 1])) return null;
            faces.Add(endCapFace);

            Shell[] shells = SewFacesWithKnownOutwardOrientation(faces.ToArray(), Precision.eps);
            if (shells.Length != 1) return null;
            Solid result = Solid.Construct();
            result.SetShell(shells[0]);
            string error;
            if (!BRepDiagnostics.ValidateSolidStrict(result, Precision.eps, out error)) return null;
            return result;
        }

        /// <summary>
        /// Curve of the cut in (angle, station) space, v = station + a·cos u + b·sin u over half a
        /// turn. With shift = atan2(-a, b), this equals amplitude·sin(u − shift). Example: a = -5,
        /// b = 0 gives amplitude 5 and shift π/2. A zero amplitude means a square cut, which is a
        /// straight line.
        /// </summary>
        private static ICurve2D MakePipeMiterPCurve(double start, double station, double a, double b)
        {
            double amplitude = Math.Sqrt(a * a + b * b);
            if (amplitude == 0.0) return new Line2D(new GeoPoint2D(start, station),
                new GeoPoint2D(start + Math.PI, station));
            double shift = Math.Atan2(-a, b);
            return new SineCurve2D(start - shift, Math.PI, ModOp2D.Translate(shift, station) *
                ModOp2D.Scale(1.0, amplitude));
        }

        /// <summary>
        /// Builds a half circle in the plane perpendicular to the axis. An affine fit then shears x
        /// and y along the axis, each by the station that puts it on the cut plane, so the arc
        /// becomes half of the miter ellipse.
        /// </summary>
        private static ICurve MakePipeMiterArc(GeoPoint center, GeoVector axis, GeoVector x,
            GeoVector y, GeoVector cutNormal, double start)
        {
            Ellipse source = Ellipse.Construct();
            source.SetArcPlaneCenterRadiusAngles(new Plane(center, x, y), center, x.Length, start, Math.PI);
            GeoVector adjustedX = x - cutNormal * x / (cutNormal * axis) * axis;
            GeoVector adjustedY = y - cutNormal * y / (cutNormal * axis) * axis;
            ModOp mapping = ModOp.Fit(new GeoPoint[] { center, center + x, center + y },
                new GeoPoint[] { center, center + adjustedX, center + adjustedY }, true);
            ICurve adjusted = ((ICurve)source).CloneModified(mapping);
            return adjusted;
        }

        /// <summary>
        /// Separating-axis test over a fixed set of candidate directions. True means some direction
        /// separates the two mitered segments by more than eps. False means none of the candidates
        /// did.
        /// </summary>
        private static bool MiteredPipePartsSeparated(Line first, GeoVector axis1, GeoVector start1,
            GeoVector end1, Line second, GeoVector axis2, GeoVector start2, GeoVector end2, double radius)
        {
            GeoVector separationBase = second.StartPoint - first.StartPoint + (second.EndPoint - first.EndPoint);
            GeoVector[] directions = new GeoVector[]
            {
                GeoVector.XAxis, GeoVector.YAxis, GeoVector.ZAxis, axis1, axis2, start1, end1, start2, end2,
                axis1 ^ axis2, separationBase, separationBase - separationBase * axis1 * axis1,
                separationBase - separationBase * axis2 * axis2
            };
            foreach (GeoVector candidate in directions)
            {
                if (candidate.IsNullVector()) continue;
                GeoVector normal = candidate.Normalized;
                double min1, max1, min2, max2;
                PipeMiterProjectionBounds(first, axis1, start1, end1, normal, radius, out min1, out max1);
                PipeMiterProjectionBounds(second, axis2, start2, end2, normal, radius, out min2, out max2);
                if (max1 < min2 - Precision.eps || max2 < min1 - Precision.eps) return true;
            }
            return false;
        }

        private static void PipeMiterProjectionBounds(Line line, GeoVector axis, GeoVector startCut,
            GeoVector endCut, GeoVector normal, double radius, out double min, out double max)
        {
            Func<GeoVector, double> amplitude = cut =>
            {
                // Projecting a cut ellipse point onto the normal equals dotting its radial offset
                // with this tilted vector. Its part perpendicular to the axis, times the radius,
                // is the largest reach of that ellipse along the normal.
                GeoVector tilted = normal - normal * axis / (cut * axis) * cut;
                tilted = tilted - tilted * axis * axis;
                return radius * tilted.Length;
            };
            double start = (line.StartPoint - GeoPoint.Origin) * normal;
            double end = (line.EndPoint - GeoPoint.Origin) * normal;
            double a1 = amplitude(startCut), a2 = amplitude(endCut);
            // The segment lies between its two cut ellipses, so its extent along the normal is the
            // hull of both ends' intervals.
            min = Math.Min(start - a1, end - a2);
            max = Math.Max(start + a1, end + a2);
        }

        /// <summary>
        /// Flips the face when the surface normal at the sample opposes the outward direction, then
        /// marks it outward. Returns false on a missing face or surface, a zero direction, or when
        /// the normal cannot be found.
        /// </summary>
        private static bool OrientCircularPipeFace(Face face, GeoPoint2D sample, GeoVector outwardDirection)
        {
            if (face == null || face.Surface == null || outwardDirection.IsNullVector()) return false;
            GeoVector normal;
            try { normal = face.Surface.GetNormal(sample); }
            catch { return false; }
            if (normal.IsNullVector()) return false;
            if (normal * outwardDirection < 0.0) face.MakeInverseOrientation();
            face.OrientedOutward = true;
            return true;
        }

        /// <summary>
        /// Only the first arc's centre, radius and plane are kept; later arcs must match them
        /// within tolerance. Example: two semicircles add up to 2π and pass. The 1e-5 slack allows
        /// for rounding in the summed sweeps.
        /// </summary>
        private static bool TryGetCircularProfile(Path profilePath, out double radius, out Plane profilePlane)
        {
            radius = 0.0;
            profilePlane = Plane.XYPlane;
            ICurve[] parts = profilePath.Curves;
            if (parts == null || parts.Length == 0) return false;

            GeoPoint center = GeoPoint.Origin;
            double sweep = 0.0;
            bool firstPart = true;
            for (int i = 0; i < parts.Length; i++)
            {
                Ellipse arc = parts[i] as Ellipse;
                if (arc == null || !arc.IsCircle) return false;
                if (firstPart)
                {
                    firstPart = false;
                    center = arc.Center;
                    radius = arc.Radius;
                    profilePlane = arc.Plane;
                }
                else
                {
                    if ((arc.Center | center) > Precision.eps) return false;
                    if (!Precision.IsEqual(arc.Radius, radius)) return false;
                    if (!Precision.SameDirection(arc.Plane.Normal, profilePlane.Normal, false)) return false;
                }
                sweep += Math.Abs(arc.SweepParameter);
            }
            return sweep >= 2.0 * Math.PI - 1e-5 && radius > Precision.eps;
        }

        private static Ellipse MakePipeCircle(GeoPoint center, GeoVector normal, GeoVector seam, double radius)
        {
            if (normal.IsNullVector()) return null;
            normal.Norm();
            // X is the seam made perpendicular to the normal, and y = normal × x. Then x × y
            // equals the normal, so the circle's plane faces along the given normal.
            GeoVector x = seam - seam * normal * normal;
            if (x.IsNullVector())
            {
                GeoVector tmp;
                normal.ArbitraryNormals(out x, out tmp);
            }
            x.Norm();
            GeoVector y = normal ^ x;
            if (y.IsNullVector()) return null;
            y.Norm();
            Ellipse circle = Ellipse.Construct();
            circle.SetCirclePlaneCenterRadius(new Plane(center, x, y), center, radius);
            return circle;
        }

        private static Face MakePipeCap(GeoPoint center, GeoVector normal, GeoVector seam, double radius)
        {
            Ellipse circle = MakePipeCircle(center, normal, seam, radius);
            if (circle == null) return null;
            Path boundary = Path.Construct();
            // Splitting at 0.5 gives the cap two half-circle edges, matching the two half faces of
            // the side.
            if (!boundary.Set(circle.Split(0.5))) return null;
            return MakeFace(boundary, (Project)null);
        }

        private static Face MakePipeCapFromSweepBoundary(GeneralSweptCurve sweptSurface, double pathParameter)
        {
            if (sweptSurface == null) return null;
            ICurve first = sweptSurface.FixedV(pathParameter, 0.0, 0.5);
            ICurve second = sweptSurface.FixedV(pathParameter, 0.5, 1.0);
            if (first == null || second == null) return null;
            Path boundary = Path.Construct();
            if (!boundary.Set(new ICurve[] { first, second })) return null;
            // The two boundary pieces may come out in opposite senses, so the second is reversed
            // and the pair is tried again before giving up.
            if (!boundary.IsClosed)
            {
                boundary = Path.Construct();
                second.Reverse();
                if (!boundary.Set(new ICurve[] { first, second })) return null;
                if (!boundary.IsClosed) return null;
            }
            return MakeFace(boundary, (Project)null);
        }

        private static ICurve[] GetSweepPathParts(Path along)
        {
            // A null path gives an empty array. Each curve is passed through AddSweepPathPart, so
            // singular curves are dropped and long B-splines become several parts.
            if (along == null) return new ICurve[0];
            List<ICurve> parts = new List<ICurve>();
            foreach (ICurve curve in along.Curves) AddSweepPathPart(curve, parts);
            return parts.ToArray();
        }

        /// <summary>
        /// True only for a path that is not planar and whose consecutive parts meet with tangents
        /// in the same direction. A closed path must also do so across its closing joint. Any
        /// exception while checking planarity gives false.
        /// </summary>
        private static bool ShouldUseContinuousSweepPath(Path along)
        {
            if (along == null) return false;
            try
            {
                if (along.GetPlanarState() == RalveLin.GeoObject.PlanarState.UnderDetermined) return false;
                GeoVector ignoredNormal;
                if (GeneralSweptCurve.TryGetReliablePlanarNormal(along, out ignoredNormal)) return false;
            }
            catch { return false; }

            ICurve[] parts = along.Curves;
            if (parts == null || parts.Length == 0) return false;
            for (int i = 1; i < parts.Length; i++)
            {
                if (!Precision.IsEqual(parts[i - 1].EndPoint, parts[i].StartPoint) ||
                    parts[i - 1].EndDirection.IsNullVector() ||
                    parts[i].StartDirection.IsNullVector() ||
                    !Precision.SameNotOppositeDirection(parts[i - 1].EndDirection, parts[i].StartDirection))
                {
                    return false;
                }
            }
            if (along.IsClosed)
            {
                ICurve last = parts[parts.Length - 1];
                ICurve first = parts[0];
                if (!Precision.IsEqual(last.EndPoint, first.StartPoint) ||
                    last.EndDirection.IsNullVector() ||
                    first.StartDirection.IsNullVector() ||
                    !Precision.SameNotOppositeDirection(last.EndDirection, first.StartDirection))
                {
                    return false;
                }
            }
            return true;
        }

        private static void AddSweepPathPart(ICurve curve, List<ICurve> parts)
        {
            if (curve == null || curve.IsSingular) return;
            int segmentCount = 1;
            BSpline bspline = curve as BSpline;
            if (bspline != null)
            {
                double length = curve.Length;
                if (length > Precision.eps)
                {
                    // One piece per 120 units of length, clamped to 1..64. Example: length 300
                    // gives ceil(2.5) = 3 pieces.
                    segmentCount = (int)Math.Ceiling(length / 120.0);
                    if (segmentCount < 1) segmentCount = 1;
                    if (segmentCount > 64) segmentCount = 64;
                }
            }

            if (segmentCount <= 1)
            {
                parts.Add(curve);
                return;
            }

            ICurve remaining = curve.Clone();
            for (int segment = 1; segment < segmentCount; segment++)
            {
                // Splitting the remainder at 1/(pieces left) gives equal parameter shares. Example
                // with 3 pieces: split at 1/3, then the rest at 1/2. If a split fails, the
                // remainder is kept whole.
                ICurve[] split = remaining.Split(1.0 / (segmentCount - segment + 1));
                if (split.Length != 2)
                {
                    parts.Add(remaining);
                    return;
                }
                parts.Add(split[0]);
                remaining = split[1];
            }
            parts.Add(remaining);
        }
    }
}
