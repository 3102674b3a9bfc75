/*
 * Removes back-to-back contact between coincident cylindrical faces inside a solid that has a
 * single shell. It pairs cylindrical faces that lie on the same cylinder and whose outward normals
 * point opposite ways. For each pair, it takes the overlap of their parameter areas, trying
 * shifted copies across the periodic u range, and records that overlap as a cut on both faces. It
 * then subtracts the cuts, turns the remaining pieces into new faces and sews them into a new
 * shell. The candidate is kept only if the shell closes, strict validation passes, and volume and
 * bounding box match the source. When false is returned, result still holds the source.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.GeoObject;
using RalveLin.Shapes;

namespace RalveLin
{
    internal static class BooleanCylinderContactRegularizer
    {
        /// <summary>
        /// Returns true without changing anything for a null solid, a solid whose shell count is
        /// not one, fewer than two cylindrical faces, or no opposing contact; also returns true
        /// when a regularized solid was built; any exception thrown inside the try block becomes
        /// false.
        /// </summary>
        internal static bool TryRegularize(Solid source, out Solid result)
        {
            result = source;
            if (source is null)
            {
                return true;
            }

            if (source.Shells.Length != 1)
            {
                return true;
            }
            Shell sourceShell = source.Shells[0];
            try
            {
                double tolerance = Precision.eps;
                Face[] cylindricalFaces = sourceShell
                    .Faces.Where(f => f.Surface is CylindricalSurface)
                    .ToArray();
                if (cylindricalFaces.Length < 2)
                {
                    return true;
                }

                // Only cylindrical faces go into the octree, so every face the box query returns
                // has an entry in faceIndex.
                OctTree<Face> tree = new(
                    sourceShell.GetExtent(0.0),
                    tolerance);
                // The index lets each unordered pair be handled once, from the face with the lower
                // index, and also skips a face paired with itself.
                Dictionary<Face, int> faceIndex = new();
                for (int i = 0; i < cylindricalFaces.Length; i++)
                {
                    faceIndex.Add(cylindricalFaces[i], i);
                    tree.AddObject(cylindricalFaces[i]);
                }

                // Holds, per face, the overlap regions to remove, each in that face's own
                // parameter space; a face may collect cuts from several partners.
                Dictionary<Face, List<SimpleShape>> cuts = new();
                void AddCut(Face face, SimpleShape cut)
                {
                    if (!cuts.TryGetValue(face, out List<SimpleShape> values))
                    {
                        cuts[face] = values = new List<SimpleShape>();
                    }
                    values.Add(cut);
                }

                for (int i = 0; i < cylindricalFaces.Length; i++)
                {
                    Face a = cylindricalFaces[i];
                    BoundingCube extent = a.GetExtent(0.0);
                    // Growing the box by the tolerance lets faces that only touch a's extent still
                    // be found.
                    extent.Expand(tolerance);
                    foreach (Face b in tree.GetObjectsFromBox(extent))
                    {
                        // Pairs not on the same cylinder within tolerance are skipped; for a
                        // match, toolToBody is used below as the map from b's parameter space into
                        // a's.
                        if (faceIndex[b] <= i ||
                            !b.Surface.SameGeometry(
                                b.Area.GetExtent(),
                                a.Surface,
                                a.Area.GetExtent(),
                                tolerance,
                                out ModOp2D toolToBody))
                        {
                            continue;
                        }

                        // A quick test at the centre of a's parameter box: the oriented normals
                        // must be antiparallel, with a dot product below -0.99999999, meaning the
                        // faces touch from opposite sides.
                        GeoPoint2D posA = a.Area.GetExtent().GetCenter();
                        GeoVector normalA =
                            a.Surface.GetNormal(posA);
                        GeoVector normalB =
                            b.Surface.GetNormal(
                                toolToBody.GetInverse() * posA);
                        if (!a.OrientedOutward)
                        {
                            normalA = -normalA;
                        }
                        if (!b.OrientedOutward)
                        {
                            normalB = -normalB;
                        }
                        if (normalA.IsNullVector() ||
                            normalB.IsNullVector() ||
                            normalA.Normalized * normalB.Normalized >
                                -0.999_999_99)
                        {
                            continue;
                        }
                        SimpleShape periodicB = b.Area.GetModified(
                            toolToBody);
                        BoundingRect extentA = a.Area.GetExtent();
                        BoundingRect extentB =
                            periodicB.GetExtent();
                        // The cylinder repeats every UPeriod in u, so b's mapped area may meet a
                        // only after whole-period shifts. For example, with a on [0, 2π], mapped b
                        // on [π, 3π] and period 2π, firstCopy = ceil(-1.5) = -1 and lastCopy =
                        // floor(0.5) = 0, so the shifts tried are -2π and 0.
                        double period = a.Surface.UPeriod;
                        int firstCopy = (int)Math.Ceiling(
                            (extentA.Left - extentB.Right) / period);
                        int lastCopy = (int)Math.Floor(
                            (extentA.Right - extentB.Left) / period);
                        // More than four candidate shifts is treated as unbounded; the exception
                        // is caught below and the method returns false.
                        if (lastCopy - firstCopy > 3)
                        {
                            throw new InvalidOperationException(
                                "Unbounded periodic cylinder contact");
                        }
                        for (int copy = firstCopy;
                            copy <= lastCopy; copy++)
                        {
                            // ofts maps b's parameters into a's for this shift; its inverse
                            // carries a cut back into b's space.
                            ModOp2D ofts = ModOp2D.Translate(
                                copy * period,
                                0.0) * toolToBody;
                            CompoundShape intersection =
                                SimpleShape.Intersect(
                                    a.Area,
                                    b.Area.GetModified(ofts),
                                    tolerance);
                            // A failed intersection aborts the whole regularization through the
                            // catch block rather than skipping this pair.
                            if (intersection is null)
                            {
                                throw new InvalidOperationException(
                                    "Cylinder contact intersection failed");
                            }
                            foreach (SimpleShape cut in
                                intersection.SimpleShapes)
                            {
                                // Pieces whose area is at most tolerance squared are treated as
                                // slivers and ignored.
                                if (cut.Area <= tolerance * tolerance)
                                {
                                    continue;
                                }
                                // The normal test is repeated at a point inside each piece,
                                // because the earlier check used only one point and the overlap
                                // may lie where the faces are not opposed.
                                GeoPoint2D cutPos =
                                    cut.GetSomeInnerPoint();
                                GeoPoint2D toolPos =
                                    ofts.GetInverse() * cutPos;
                                GeoVector cutNormalA =
                                    a.Surface.GetNormal(cutPos);
                                GeoVector cutNormalB =
                                    b.Surface.GetNormal(toolPos);
                                if (!a.OrientedOutward)
                                {
                                    cutNormalA = -cutNormalA;
                                }
                                if (!b.OrientedOutward)
                                {
                                    cutNormalB = -cutNormalB;
                                }
                                if (cutNormalA.IsNullVector() ||
                                    cutNormalB.IsNullVector() ||
                                    cutNormalA.Normalized *
                                        cutNormalB.Normalized >
                                        -0.999_999_99)
                                {
                                    continue;
                                }
                                // The same region is removed from both faces, each copy expressed
                                // in that face's own parameters.
                                AddCut(a, cut);
                                AddCut(
                                    b,
                                    cut.GetModified(
                                        ofts.GetInverse()));
                            }
                        }
                    }
                }

                if (cuts.Count == 0)
                {
                    return true;
                }

                List<Face> faces = new();
                foreach (Face original in sourceShell.Faces)
                {
                    if (!cuts.TryGetValue(
                        original,
                        out List<SimpleShape> faceCuts))
                    {
                        // Faces with no cuts are carried over as unchanged clones.
                        faces.Add((Face)original.Clone());
                        continue;
                    }
                    // Every cut is subtracted from every piece left so far, so a face may split
                    // into several pieces or vanish entirely when the cuts cover it; one null
                    // subtraction rejects the whole result.
                    List<SimpleShape> remaining = new() {
                        original.Area.Clone() };
                    foreach (SimpleShape cut in faceCuts)
                    {
                        List<SimpleShape> next = new();
                        foreach (SimpleShape shape in remaining)
                        {
                            CompoundShape difference =
                                SimpleShape.Subtract(
                                    shape,
                                    cut,
                                    tolerance);
                            if (difference is null)
                            {
                                return false;
                            }
                            next.AddRange(difference.SimpleShapes);
                        }
                        remaining = next;
                    }
                    foreach (SimpleShape shape in remaining)
                    {
                        // Each piece becomes a face on a clone of the original surface. Its
                        // orientation is flipped when it differs from the original, so the new
                        // shell keeps the same inside.
                        Face split = Face.MakeFace(
                            original.Surface.Clone(),
                            shape);
                        split.CopyAttributes(original);
                        if (split.OrientedOutward !=
                            original.OrientedOutward)
                        {
                            split.ReverseOrientation();
                        }
                        faces.Add(split);
                    }
                }

                // Sewing must yield a closed shell; open edges anywhere other than at poles mean
                // the removed contact did not leave a watertight boundary.
                Shell sewn = Shell.SewFacesTopology(
                    faces.ToArray(),
                    tolerance);
                if (sewn is null || sewn.HasOpenEdgesExceptPoles())
                {
                    return false;
                }
                Solid candidate = Solid.Construct();
                candidate.CopyAttributes(source);
                sewn.CopyAttributes(sourceShell);
                candidate.SetShell(sewn);
                // Strict validation runs with a tolerance one hundred times the working tolerance.
                if (!BRepDiagnostics.ValidateSolidStrict(
                    candidate,
                    tolerance * 100,
                    out string invalid))
                {
                    return false;
                }
                // Removing contact regions must not change the enclosed volume. The allowed
                // difference is the larger of 1e-6 and 1e-9 of the source volume: a volume of 1000
                // allows 1e-6, and a volume of 1e9 allows 1.
                double sourceVolume = source.Volume(1.0e-5);
                double candidateVolume = candidate.Volume(1.0e-5);
                if (!double.IsFinite(sourceVolume) ||
                    !double.IsFinite(candidateVolume) ||
                    Math.Abs(sourceVolume - candidateVolume) >
                        Math.Max(1.0e-6,
                            Math.Abs(sourceVolume) * 1.0e-9))
                {
                    return false;
                }
                // The bounding box centres, and each of the three box sizes, must agree within ten
                // times the tolerance.
                BoundingCube beforeExtent = source.GetExtent(0.0);
                BoundingCube afterExtent = candidate.GetExtent(0.0);
                if ((beforeExtent.GetCenter() |
                        afterExtent.GetCenter()) > tolerance * 10 ||
                    Math.Abs(
                        beforeExtent.XDiff - afterExtent.XDiff) >
                        tolerance * 10 ||
                    Math.Abs(
                        beforeExtent.YDiff - afterExtent.YDiff) >
                        tolerance * 10 ||
                    Math.Abs(
                        beforeExtent.ZDiff - afterExtent.ZDiff) >
                        tolerance * 10)
                {
                    return false;
                }
                // result changes only here, after every check has passed.
                result = candidate;
                // When the trace variable equals "1", this reports the face count before and
                // after, the number of cut faces, and the volume change at full G17 precision.
                if (Environment.GetEnvironmentVariable(
                    "IXVITO_TRACE_PLANAR_CONTACT") == "1")
                {
                    Console.Error.WriteLine(
                        $"[IxviTo CylinderContact] regularized " +
                        $"faces={sourceShell.Faces.Length}->" +
                        $"{sewn.Faces.Length} affected={cuts.Count} " +
                        $"volumeDelta=" +
                        (candidateVolume - sourceVolume).ToString(
                            "G17"));
                }
                return true;
            }
            catch (Exception exception)
            {
                // Rejections, including thrown exceptions, are reported under the same trace
                // variable before false is returned.
                if (Environment.GetEnvironmentVariable(
                    "IXVITO_TRACE_PLANAR_CONTACT") == "1")
                {
                    Console.Error.WriteLine(
                        "[IxviTo CylinderContact] rejected: " +
                        exception);
                }
                return false;
            }
        }
    }
}
