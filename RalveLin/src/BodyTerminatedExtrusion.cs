/*
 * Extends an extrusion prism until it reaches an existing solid and merges the new material into
 * that solid. TryGetVector picks a direction and length that carry the profile past the far side
 * of the body's bounding box. TryCreate works on clones: it finds the prism's planar start and end
 * caps, subtracts the body from the prism, and keeps the single component that still covers the
 * start cap. TryJoinContact then merges that component with the body, either through Solid.Unite
 * when every contact face is planar or by splitting the body's faces and sewing a new shell.
 * MapRegion carries 2D regions between surface parameter spaces throughout, and cancellation is
 * checked around the expensive Boolean steps.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;

namespace RalveLin
{
    internal static class BodyTerminatedExtrusion
    {
        /// <summary>
        /// Returns a vector along the requested axis that is long enough to push the profile
        /// completely through the body's bounding box. It fails on null inputs, a null request,
        /// empty extents or a non-finite length.
        /// </summary>
        internal static bool TryGetVector(GeoObject.Solid body, GeoObject.IGeoObject profile, GeoVector requested, out GeoVector extrusion)
        {
            extrusion = GeoVector.NullVector;
            if (body == null || profile == null || requested.IsNullVector()) return false;
            BoundingCube bodyBounds = body.GetExtent(0);
            BoundingCube profileBounds = ((IOctTreeInsertable)profile).GetExtent(0);
            if (bodyBounds.IsEmpty || profileBounds.IsEmpty) return false;

            GeoVector direction = requested.Normalized;
            // Turns the direction toward the body. For example, a center difference of (-3,0,0)
            // against a direction of (1,0,0) gives -3, so the direction is flipped to (-1,0,0).
            if ((bodyBounds.GetCenter() - profileBounds.GetCenter()) * direction < 0.0)
                direction = -direction;

            // Projects the box corners onto the direction. The farthest body corner minus the
            // nearest profile corner is the span the extrusion must cross.
            double bodyMax = bodyBounds.Points.Max(p => (p - GeoPoint.Origin) * direction);
            double profileMin = profileBounds.Points.Min(p => (p - GeoPoint.Origin) * direction);
            // Adds an overshoot so the prism clearly exits the body. Example: bodyMax 10,
            // profileMin 0 and a body size of 20 give 10 - 0 + max(1, eps*1000) = 11.
            double distance = bodyMax - profileMin + Math.Max(bodyBounds.Size * 0.05, Precision.eps * 1000.0);
            // The negated comparison also rejects NaN, which would slip past a plain distance <= 0
            // test.
            if (!(distance > 0.0) || !double.IsFinite(distance)) return false;
            extrusion = distance * direction;
            return true;
        }

        /// <summary>
        /// Produces the body extended by the part of the prism that lies outside it and touches the
        /// start cap. Both solids must have exactly one shell.
        /// </summary>
        internal static bool TryCreate(GeoObject.Solid source, GeoObject.Solid prism, GeoVector extrusion,
            CancellationToken cancellation, out GeoObject.Solid result)
        {
            result = null;
            if (source?.Shells.Length != 1 || prism?.Shells.Length != 1 || extrusion.IsNullVector()) return false;
            var direction = extrusion.Normalized;
            // The Boolean and sewing steps below use these clones, not the caller's solids.
            var body = (GeoObject.Solid)source.Clone();
            var piece = (GeoObject.Solid)prism.Clone();
            // Start caps are planar faces whose normal points against the extrusion direction, and
            // end caps are those whose normal points along it. Side faces, with a dot product
            // within 1e-8 of zero, fall into neither group.
            var starts = piece.Shells[0].Faces
                .Where(f => f.Surface is GeoObject.PlaneSurface plane && plane.Normal.Normalized * direction < -1e-8)
                .ToArray();
            var ends = piece.Shells[0].Faces
                .Where(f => f.Surface is GeoObject.PlaneSurface plane && plane.Normal.Normalized * direction > 1e-8)
                .ToArray();
            // Exactly one start cap and one end cap are required, so profiles with non-planar or
            // multiple caps are rejected.
            if (starts.Length != 1 || ends.Length != 1) return false;

            cancellation.ThrowIfCancellationRequested();
            // Removes the body's volume from the prism, leaving the pieces outside it. A null
            // result is treated as no components, which leads to the false return below.
            var components = GeoObject.Solid.Subtract(piece, body);
            cancellation.ThrowIfCancellationRequested();
            GeoObject.Solid addition = null;
            foreach (var component in components ?? Array.Empty<GeoObject.Solid>())
            {
                if (component?.Shells.Length != 1) return false;
                // A component qualifies if one of its faces matches the start cap exactly, or if
                // its faces together with the body's faces tile the start cap.
                bool coversStart = component.Shells[0].Faces.Any(face => SameRegion(face, starts[0])) ||
                    CoversStartWithExistingMaterial(starts[0], component, body);
                if (!coversStart) continue;
                if (addition != null) return false; // a second start cap is a disjoint component, not a valid addition.
                if (component.Shells[0].Faces.Any(face => face.Surface.SameGeometry(face.Domain, ends[0].Surface,
                    ends[0].Domain, Precision.eps, out _)))
                    return false; // a closed through-body tube is not one selected-side solid.
                addition = component;
            }

            if (addition == null) return false;
            var united = TryJoinContact(body, addition, direction, out result);
            cancellation.ThrowIfCancellationRequested();
            return united;
        }

        /// <summary>
        /// Two planar faces are the same region when their surfaces coincide and each area minus
        /// the other, taken in the second face's parameter space, is empty. A failed Boolean counts
        /// as a mismatch.
        /// </summary>
        private static bool SameRegion(GeoObject.Face first, GeoObject.Face second)
        {
            if (!(first.Surface is GeoObject.PlaneSurface) || !(second.Surface is GeoObject.PlaneSurface) ||
                !first.Surface.SameGeometry(first.Domain, second.Surface, second.Domain, Precision.eps, out var map))
                return false;
            var transformed = MapRegion(first.Area, map, second.Surface);
            var first2second = Shapes.SimpleShape.Subtract(transformed, second.Area.Clone(), Precision.eps);
            var second2first = Shapes.SimpleShape.Subtract(second.Area.Clone(), transformed, Precision.eps);
            return first2second != null && second2first != null && first2second.Empty && second2first.Empty;
        }

        /// <summary>
        /// Subtracts from the start cap's area every coplanar, same-facing face of the component
        /// and of the body. It is true only when nothing of the cap remains and at least one
        /// component face overlapped the cap by more than eps squared.
        /// </summary>
        private static bool CoversStartWithExistingMaterial(GeoObject.Face start, GeoObject.Solid piece,
            GeoObject.Solid body)
        {
            var uncovered = new List<Shapes.SimpleShape> { start.Area.Clone() };
            bool usedExistingMaterial = false;
            var startNormal = (start.Surface as GeoObject.PlaneSurface).Normal;
            var startDirection = startNormal.Normalized;

            foreach (var candidate in piece.Shells[0].Faces.Concat(body.Shells[0].Faces))
            {
                if (!(candidate.Surface is GeoObject.PlaneSurface)) continue;
                var candidateNormal = (candidate.Surface as GeoObject.PlaneSurface).Normal;
                // Requires the normals to be parallel and equally oriented within 1e-8, so
                // opposite-facing coplanar faces do not count as cover.
                if (candidateNormal.Normalized * startDirection < 1.0 - 1e-8 ||
                    !candidate.Surface.SameGeometry(candidate.Domain, start.Surface, start.Domain, Precision.eps, out var map))
                    continue;
                var mapped = MapRegion(candidate.Area, map, start.Surface);
                if (piece.Shells[0].Faces.Contains(candidate))
                {
                    var intersection = Shapes.SimpleShape.Intersect(start.Area, mapped, Precision.eps);
                    // A failed intersection makes the whole cover test fail, not just this
                    // candidate.
                    if (intersection == null) return false;
                    usedExistingMaterial |= intersection.SimpleShapes.Any(region => region.Area > Precision.eps * Precision.eps);
                }

                var next = new List<Shapes.SimpleShape>();
                foreach (var region in uncovered)
                {
                    var difference = Shapes.SimpleShape.Subtract(region, mapped, Precision.eps);
                    if (difference == null) return false;
                    next.AddRange(difference.SimpleShapes);
                }
                uncovered = next;
            }

            return usedExistingMaterial && uncovered.Count == 0;
        }

        /// <summary>
        /// First, finds which addition faces touch body faces: coincident geometry, opposite
        /// normals and overlapping areas. It records each overlap under its body face and requires
        /// every touching face to be fully covered and not to face backwards. Then it builds the
        /// merged solid and validates it strictly. Any exception is traced and turned into false.
        /// </summary>
        private static bool TryJoinContact(GeoObject.Solid source, GeoObject.Solid addition, GeoVector direction,
            out GeoObject.Solid result)
        {
            result = null;
            if (source?.Shells.Length != 1 || addition?.Shells.Length != 1) return false;
            double precision = Precision.eps;
            var sourceSplits = new Dictionary<GeoObject.Face, List<Shapes.SimpleShape>>();
            var contactFaces = new HashSet<GeoObject.Face>();
            try
            {
                foreach (var contact in addition.Shells[0].Faces)
                {
                    double covered = 0.0;
                    // Mapping with the identity cloned segments gives an independent copy of the
                    // contact area that can be reduced as overlaps are found.
                    var uncovered = new List<Shapes.SimpleShape>
                    {
                        MapRegion(contact.Area, ModOp2D.Identity, contact.Surface)
                    };
                    foreach (var sourceFace in source.Shells[0].Faces)
                    {
                        if (!contact.Surface.SameGeometry(contact.Domain, sourceFace.Surface, sourceFace.Domain, precision,
                            out var map)) continue;
                        var sample = contact.Area.GetSomeInnerPoint();
                        // Only faces whose normals are opposite within 1e-8 at a sample point are
                        // treated as touching. Faces pointing the same way are skipped.
                        if (contact.Surface.GetNormal(sample).Normalized * sourceFace.Surface.GetNormal(map * sample).Normalized > -1.0 + 1e-8)
                            continue;
                        var mapped = MapRegion(contact.Area, map, sourceFace.Surface);
                        var sourceDomain = sourceFace.Domain;
                        var mappedBounds = mapped.GetExtent();
                        // On periodic surfaces the mapped region may lie one or more periods away
                        // from the body face's domain, so each combination of u and v shifts is
                        // tried.
                        foreach (double uShift in PeriodShifts(sourceDomain.Left, sourceDomain.Right,
                            mappedBounds.Left, mappedBounds.Right, sourceFace.Surface.UPeriod))
                            foreach (double vShift in PeriodShifts(sourceDomain.Bottom, sourceDomain.Top,
                                mappedBounds.Bottom, mappedBounds.Top, sourceFace.Surface.VPeriod))
                            {
                                var shifted = ModOp2D.Translate(uShift, vShift) * map;
                                var intersections = Shapes.SimpleShape.Intersect(sourceFace.Area, MapRegion(contact.Area, shifted, sourceFace.Surface), precision);
                                if (intersections == null) return false;
                                foreach (var overlap in intersections.SimpleShapes)
                                {
                                    if (overlap.Area <= precision * precision) continue;
                                    if (!sourceSplits.TryGetValue(sourceFace, out var splits))
                                        sourceSplits[sourceFace] = splits = new List<Shapes.SimpleShape>();
                                    splits.Add(overlap);
                                    // Converts the overlap area back to contact-parameter units.
                                    // For example, an overlap area of 4 under a map with
                                    // determinant 2 adds 2. Abs keeps mirrored maps positive.
                                    covered += Math.Abs(overlap.Area / shifted.Determinant);
                                    var overlapContact = MapRegion(overlap, shifted.GetInverse(), contact.Surface);
                                    var next = new List<Shapes.SimpleShape>();
                                    foreach (var region in uncovered)
                                    {
                                        var difference = Shapes.SimpleShape.Subtract(region, overlapContact, precision);
                                        if (difference == null) return false;
                                        next.AddRange(difference.SimpleShapes.Where(shape => shape.Area > precision * precision));
                                    }
                                    uncovered = next;
                                }
                            }
                    }
                    // Faces with no significant overlap are simply not contact faces. A face that
                    // is only partly covered aborts the join.
                    if (covered > precision * precision)
                    {
                        if (uncovered.Count > 0) { Trace("uncovered contact regions=" + uncovered.Count); return false; }
                        // Samples the start, middle and end of every boundary segment plus one
                        // inner point. A normal there pointing against the extrusion by more than
                        // 1e-8 rejects the join.
                        var boundarySamples = contact.Area.Segments.SelectMany(curve => new[]
                        {
                            curve.StartPoint, curve.PointAt(0.5), curve.EndPoint
                        }).Append(contact.Area.GetSomeInnerPoint());
                        if (boundarySamples.Any(uv =>
                            contact.Surface.GetNormal(uv).Normalized * direction < -1e-8)) return false;
                        contactFaces.Add(contact);
                    }
                }
                if (contactFaces.Count == 0) return false;

                // With only planar contacts, the library union is used and then both the solid and
                // each face's loops are validated.
                if (contactFaces.All(face => face.Surface is GeoObject.PlaneSurface))
                {
                    var directUnion = GeoObject.Solid.Unite(source, addition);
                    if (directUnion == null || !GeoObject.BRepDiagnostics.ValidateSolidStrict(directUnion,
                        precision, out _)) return false;
                    foreach (var loopFace in directUnion.Shells.SelectMany(shell => shell.Faces))
                        if (!GeoObject.BRepFaceLoopValidator.ValidateFace(loopFace, precision,
                            out _)) return false;
                    result = directUnion;
                    return true;
                }

                // Body faces without overlaps are cloned unchanged. Split faces have every overlap
                // subtracted, each remaining region becomes a new face on a cloned surface with
                // copied attributes, and a fully consumed face disappears.
                var faces = new List<GeoObject.Face>();
                var rebuiltFaces = new HashSet<GeoObject.Face>();
                foreach (var sourceFace in source.Shells[0].Faces)
                {
                    if (!sourceSplits.TryGetValue(sourceFace, out var splits))
                    {
                        faces.Add((GeoObject.Face)sourceFace.Clone()); continue;
                    }
                    var sourceRegions = new List<Shapes.SimpleShape> { sourceFace.Area.Clone() };
                    foreach (var split in splits)
                    {
                        var next = new List<Shapes.SimpleShape>();
                        foreach (var region in sourceRegions)
                        {
                            var difference = Shapes.SimpleShape.Subtract(region, split, precision);
                            if (difference == null) return false;
                            next.AddRange(difference.SimpleShapes);
                        }
                        sourceRegions = next;
                    }
                    foreach (var region in sourceRegions)
                    {
                        var rebuilt = GeoObject.Face.MakeFace(sourceFace.Surface.Clone(), region);
                        rebuilt.CopyAttributes(sourceFace);
                        faces.Add(rebuilt);
                        rebuiltFaces.Add(rebuilt);
                    }
                }
                // The addition contributes clones of all its faces except the contact faces, which
                // lie inside the merged solid.
                var addedFaces = new HashSet<GeoObject.Face>(addition.Shells[0].Faces.Except(contactFaces)
                    .Select(face => (GeoObject.Face)face.Clone()));
                faces.AddRange(addedFaces);
                // After sewing, each open edge of a rebuilt face must match exactly one open edge
                // from another face and is replaced by it. Zero or several matches abort.
                var shell = GeoObject.Shell.SewFacesTopology(faces.ToArray(), precision);
                if (shell != null)
                {
                    var openEdges = shell.OpenEdgesExceptPoles;
                    foreach (Edge edge in openEdges.Where(e => rebuiltFaces.Contains(e.PrimaryFace)))
                    {
                        if (edge.SecondaryFace != null) continue;
                        var duplicates = openEdges.Where(other => other.SecondaryFace == null &&
                            !rebuiltFaces.Contains(other.PrimaryFace) && CurvesMatch(edge.Curve3D, other.Curve3D, precision)).ToArray();
                        if (duplicates.Length != 1) { Trace("contact edge matches=" + duplicates.Length); return false; }
                        var duplicate = duplicates[0];
                        if (!edge.PrimaryFace.ReplaceEdge(edge, duplicate, precision)) { Trace("contact edge replacement rejected"); return false; }
                    }
                }
                Trace("sewn faces=" + shell?.Faces.Length + " open=" + shell?.OpenEdgesExceptPoles.Length);
                // The shell must be closed, and no edge may run the same way in both of its faces,
                // since that would mean inconsistent orientation.
                if (shell == null || shell.OpenEdgesExceptPoles.Length > 0 ||
                    shell.Edges.Any(e => e.PrimaryFace != null && e.SecondaryFace != null &&
                    e.Forward(e.PrimaryFace) == e.Forward(e.SecondaryFace))) return false;
                var body = GeoObject.Solid.Construct();
                body.CopyAttributes(source);
                shell.CopyAttributes(source.Shells[0]);
                body.SetShell(shell);
                if (!GeoObject.BRepDiagnostics.ValidateSolidStrict(body, precision, out string reason))
                {
                    Trace(reason); return false;
                }
                foreach (var loopFace in shell.Faces)
                    if (!GeoObject.BRepFaceLoopValidator.ValidateFace(loopFace, precision,
                        out _)) return false;
                result = body;
                return true;
            }
            catch (Exception ex) { Trace(ex.ToString()); return false; }
        }

        /// <summary>
        /// Yields multiples of the period that shift the range [bMin,bMax] onto [aMin,aMax].
        /// Example: a=[0,2π], b=[5,7] gives first=ceil(-7/2π)=-1 and last=floor((2π-5)/2π)=0, so
        /// -2π and 0. A non-periodic surface yields only 0, and more than five shifts throw.
        /// </summary>
        private static IEnumerable<double> PeriodShifts(double aMin, double aMax,
            double bMin, double bMax, double period)
        {
            if (!(period > 0.0) || !double.IsFinite(period)) { yield return 0.0; yield break; }
            int first = (int)Math.Ceiling((aMin - bMax) / period);
            int last = (int)Math.Floor((aMax - bMin) / period);
            if (last - first > 4) throw new InvalidOperationException("Invalid periodic contact domain");
            for (int n = first; n <= last; ++n) yield return n * period;
        }

        /// <summary>
        /// Curves match when their endpoints agree in one orientation and 17 evenly spaced
        /// parameters from 0 to 1 stay within tolerance in that same orientation.
        /// </summary>
        private static bool CurvesMatch(GeoObject.ICurve a, GeoObject.ICurve b, double tolerance)
        {
            bool forward = a.StartPoint.Distance(b.StartPoint) <= tolerance &&
                a.EndPoint.Distance(b.EndPoint) <= tolerance;
            bool reverse = a.StartPoint.Distance(b.EndPoint) <= tolerance &&
                a.EndPoint.Distance(b.StartPoint) <= tolerance;
            if (!forward && !reverse) return false;
            for (int i = 0; i <= 16; ++i)
            {
                double p = i / 16.0;
                forward &= a.PointAt(p).Distance(b.PointAt(p)) <= tolerance;
                reverse &= a.PointAt(p).Distance(b.PointAt(1.0 - p)) <= tolerance;
            }
            return forward || reverse;
        }

        /// <summary>
        /// Applies the 2D mapping to a clone of every outline and hole segment and rebinds
        /// projected pcurves to the target surface. It throws when a rebind is refused, which
        /// TryJoinContact catches.
        /// </summary>
        private static Shapes.SimpleShape MapRegion(Shapes.SimpleShape region, ModOp2D mapping,
            GeoObject.ISurface support)
        {
            Shapes.Border Rebind(Shapes.Border border)
            {
                List<Curve2D.ICurve2D> curves = new List<Curve2D.ICurve2D>();
                foreach (var curve in border.GetClonedSegments())
                {
                    var mapped = curve.GetModified(mapping);
                    if (mapped is InterpolatedDualSurfaceCurve.ProjectedCurve projected &&
                        !projected.IxviToTryRebindActiveSurface(support))
                        throw new InvalidOperationException("Cannot rebind contact pcurve");
                    if (mapped is ProjectedCurve legacyProjected &&
                        !legacyProjected.IxviToTryRebindSurface(support))
                        throw new InvalidOperationException("Cannot rebind projected contact pcurve");
                    curves.Add(mapped);
                }
                // A mirror maps an outer loop to a clockwise loop. Keep the
                // finite edges continuous while restoring the outer orientation.
                if (mapping.Determinant < 0.0)
                {
                    curves.Reverse();
                    foreach (var curve in curves) curve.Reverse();
                }
                return new Shapes.Border(curves.ToArray(), true, true);
            }

            return new Shapes.SimpleShape(Rebind(region.Outline), region.Holes.Select(Rebind).ToArray());
        }

        /// <summary>
        /// Writes to standard error only when IXVITO_TRACE_EXTRUDE_TO_BODY is exactly "1".
        /// </summary>
        private static void Trace(string message)
        {
            if (Environment.GetEnvironmentVariable("IXVITO_TRACE_EXTRUDE_TO_BODY") == "1")
                Console.Error.WriteLine("[ExtrudeToBody] " + message);
        }
    }
}
