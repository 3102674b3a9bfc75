/*
 * Builds a closed Solid from faces that bound a thick wall by running a fixed chain of repair
 * attempts and returning the first result that MakeSolidIfClosedAndConsistent accepts.
 * TryBuildThickSolidFromFaces drives the chain. It tries the cloned faces unchanged, then a
 * split-and-connect pass, stitching of coincident open-edge pairs, planar patching of small open
 * loops, a retry at a larger tolerance, a sewing pass and finally a robust builder. The pair
 * helpers measure how closely two open edges coincide, score which one survives, and size a
 * tolerance from the shell extent. The ownership helpers rebuild each edge's primary and secondary
 * face links from the faces that actually list it. Within pass one, later steps work on the same
 * mutated faces and shell that earlier steps left behind, so their order matters.
 */
using System;
using System.Runtime.Serialization;
using RalveLin.Attribute;
using RalveLin.Shapes;
using RalveLin.Curve2D;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// Defines a shell of faces which may be open or closed.
    /// </summary>
    public partial class Shell : IGeoObjectImpl, ISerializable, IColorDef, ITransparency, IGetSubShapes, IGeoObjectOwner, IDeserializationCallback, IExportStep, IJsonSerialize, IJsonSerializeDone
    {
        #region Thick-surface-to-Solid helpers
        /// <summary>
        /// Returns null when every attempt fails. Each pass starts from a new CloneConsistentFaces
        /// result built from faces. A fuzzyConnectTolerance at or below Precision.eps disables the
        /// larger-tolerance retries, and a wallThickness at or below Precision.eps disables
        /// open-loop patching. With skipExpensive set, or once budgetWatch reports the budget
        /// spent, the sewing and robust passes are skipped.
        /// </summary>
        private static Solid TryBuildThickSolidFromFaces(System.Collections.Generic.List<Face> faces, Stopwatch budgetWatch = null, bool skipExpensive = false, double fuzzyConnectTolerance = 0.0, double wallThickness = 0.0)
        {
            // An empty or null list returns at once, before any tracing.
            if (faces == null || faces.Count == 0) return null;
            TraceThick("TryBuildThickSolid start faces=" + faces.Count);
            TraceThickStage("TryBuildThickSolid start faces=" + faces.Count);
            TraceThickStage("TryBuildThickSolid clone start");
            Face[] cloned = CloneConsistentFaces(faces);
            TraceThickStage("TryBuildThickSolid clone done=" + (cloned == null ? "null" : cloned.Length.ToString()));
            // A failed clone ends the whole build with null, because no later pass can start
            // without it.
            if (cloned == null) return null;
            // First try the cloned faces as they are, before any connection pass changes their edges.
            try
            {
                TraceFacesPcurveSelfState("TryBuildThickSolid pass1 after clone", cloned);
                // If the faces already form a closed, consistent shell, the method returns here
                // and no repair step touches them.
                Shell topologyPreserving = MakeShell(cloned, false);
                TraceThick("TryBuildThickSolid topology-preserving open=" + (topologyPreserving?.OpenEdges?.Length ?? -1) + " openExceptPoles=" + (topologyPreserving?.OpenEdgesExceptPoles?.Length ?? -1) + " closed=" + (topologyPreserving != null && topologyPreserving.IsClosed));
                Solid topologyPreservingSolid = MakeSolidIfClosedAndConsistent(topologyPreserving);
                if (topologyPreservingSolid != null) return topologyPreservingSolid;
                // Degenerate edges are removed before the T-junction split, again after it, and
                // once more after both connection steps, so each step starts from loops without
                // them.
                RemoveDegenerateEdgesFromFaces(cloned, Precision.eps);
                TraceThick("TryBuildThickSolid pass1 split start");
                TraceThickStage("TryBuildThickSolid pass1 split start");
                SplitLinearTJunctionEdges(cloned, Precision.eps);
                TraceThickStage("TryBuildThickSolid pass1 split done");
                TraceFacesPcurveSelfState("TryBuildThickSolid pass1 after split", cloned);
                RemoveDegenerateEdgesFromFaces(cloned, Precision.eps);
                TraceFacesPcurveSelfState("TryBuildThickSolid pass1 after remove degenerate", cloned);
                TraceThick("TryBuildThickSolid pass1 connect start");
                TraceThickStage("TryBuildThickSolid pass1 connect start");
                // Both connection steps use Precision.eps with a zero second tolerance, so pass
                // one joins only edges that already coincide at that precision.
                ConnectFaces(cloned, Precision.eps, 0.0);
                TraceThickStage("TryBuildThickSolid pass1 connect done");
                TraceFacesPcurveSelfState("TryBuildThickSolid pass1 after connect faces", cloned);
                TraceThick("TryBuildThickSolid pass1 connect open start");
                TraceThickStage("TryBuildThickSolid pass1 connect open start");
                ConnectOpenEdgesSharingVertices(cloned, Precision.eps, 0.0);
                TraceThickStage("TryBuildThickSolid pass1 connect open done");
                TraceFacesPcurveSelfState("TryBuildThickSolid pass1 after connect open", cloned);
                RemoveDegenerateEdgesFromFaces(cloned, Precision.eps);
                TraceFacesPcurveSelfState("TryBuildThickSolid pass1 after final remove degenerate", cloned);
                TraceThick("TryBuildThickSolid pass1 make shell start");
                TraceThickStage("TryBuildThickSolid pass1 make shell start");
                // The shell is rebuilt from the faces as the connection steps left them. Later
                // stitching steps modify this shell's faces in place.
                Shell shell = MakeShell(cloned, false);
                TraceThickStage("TryBuildThickSolid pass1 make shell done open=" + (shell?.OpenEdges?.Length ?? -1));
                TraceThick("TryBuildThickSolid pass1 shell open=" + (shell?.OpenEdges?.Length ?? -1) + " closed=" + (shell != null && shell.IsClosed));
                TraceOpenEdgesForThick(shell);
                TraceThick("TryBuildThickSolid pass1 make solid start");
                TraceThickStage("TryBuildThickSolid pass1 make solid start");
                Solid solid = MakeSolidIfClosedAndConsistent(shell);
                TraceThickStage("TryBuildThickSolid pass1 make solid done=" + (solid == null ? "null" : "ok"));
                TraceThick("TryBuildThickSolid pass1 solid=" + (solid == null ? "null" : "ok"));
                if (solid != null) return solid;
                // A null shell counts as int.MaxValue open edges. With skipExpensive set, that
                // forces the give-up branch below.
                int passOnePatchedOpenCount = shell?.OpenEdges?.Length ?? int.MaxValue;
                // In skip-expensive mode, more than 8 open edges ends the build here. For example,
                // 9 open edges return null (after an optional limited-tolerance attempt), while 8
                // continue to the stitching steps below.
                if (skipExpensive && passOnePatchedOpenCount > 8)
                {
                    // The limited-tolerance attempt runs in this branch only when
                    // AllowComplexThickLimitedToleranceFallback agrees and a fuzzy tolerance is
                    // set.
                    if (fuzzyConnectTolerance > Precision.eps && AllowComplexThickLimitedToleranceFallback())
                    {
                        TraceThickStage("TryBuildThickSolid limited fallback start open=" + passOnePatchedOpenCount);
                        Solid limited = TryBuildThickSolidWithLimitedTolerance(faces, fuzzyConnectTolerance);
                        TraceThickStage("TryBuildThickSolid limited fallback done=" + (limited == null ? "null" : "ok"));
                        if (limited != null) return limited;
                    }
                    else if (fuzzyConnectTolerance > Precision.eps)
                    {
                        TraceThickStage("TryBuildThickSolid limited fallback skipped for complex open=" + passOnePatchedOpenCount);
                    }

                    TraceThick("TryBuildThickSolid complex candidate left too many open edges; expensive retries skipped open=" + passOnePatchedOpenCount);
                    TraceThickStage("TryBuildThickSolid complex candidate open=" + passOnePatchedOpenCount + " returning null");
                    // Returning here also bypasses pass two and the robust builder, because they
                    // follow the try block.
                    return null;
                }

                // Stitching replaces edges on the shell's own faces, so the same shell object is
                // tested again afterwards.
                if (TryConnectCoincidentOpenEdgePairs(shell, fuzzyConnectTolerance))
                {
                    TraceThick("TryBuildThickSolid coincident open pairs solid start");
                    solid = MakeSolidIfClosedAndConsistent(shell);
                    TraceThick("TryBuildThickSolid coincident open pairs solid=" + (solid == null ? "null" : "ok"));
                    if (solid != null) return solid;
                }
                // Try to close small open boundary loops with planar patches.
                Solid patchedSolid = TryBuildThickSolidWithSmallOpenLoopPatches(shell, wallThickness, fuzzyConnectTolerance);
                if (patchedSolid != null) return patchedSolid;
                // This last local step applies only when exactly two open edges remain, and it
                // reports success only if the shell ends with none.
                if (TryConnectSingleCoincidentOpenEdgePair(shell, fuzzyConnectTolerance))
                {
                    TraceThick("TryBuildThickSolid local coincident pair solid start");
                    solid = MakeSolidIfClosedAndConsistent(shell);
                    TraceThick("TryBuildThickSolid local coincident pair solid=" + (solid == null ? "null" : "ok"));
                    if (solid != null) return solid;
                }
                // Retry the connection with the larger tolerance.
                if (fuzzyConnectTolerance > Precision.eps)
                {
                    Solid limitedSolid = TryBuildThickSolidWithLimitedTolerance(faces, fuzzyConnectTolerance);
                    if (limitedSolid != null) return limitedSolid;
                }
            }
            catch (Exception e)
            {
                TraceThick("TryBuildThickSolid pass1 exception=" + e.GetType().Name + ": " + e.Message);
            }

            // IXVITO_SKIP_THICK_SEW accepts "1" or "true" in any letter case; any other value,
            // or a failure to read the environment, leaves pass two enabled.
            bool skipPass2 = false;
            // A missing or unreadable variable leaves skipPass2 false.
            try
            {
                string v = Environment.GetEnvironmentVariable("IXVITO_SKIP_THICK_SEW");
                skipPass2 = v == "1" || string.Equals(v, "true", StringComparison.OrdinalIgnoreCase);
            }
            catch { }
            try
            {
                TraceThick("TryBuildThickSolid pass2 clone start");
                // Skipping is done by throwing, which the catch below turns into a trace line, so
                // control still reaches the robust step.
                if (skipPass2)
                {
                    TraceThick("TryBuildThickSolid pass2 skipped by env");
                    throw new InvalidOperationException("skipped by IXVITO_SKIP_THICK_SEW");
                }
                // ThickBudgetExceeded receives the caller's stopwatch, which may be null.
                if (skipExpensive || ThickBudgetExceeded(budgetWatch, skipExpensive))
                {
                    TraceThick("TryBuildThickSolid pass2 skipped for complex/budget");
                    throw new InvalidOperationException("skipped expensive sew pass");
                }
                // A failed clone here returns null for the whole method, so the robust step is not
                // reached.
                Face[] sewClone = CloneConsistentFaces(faces);
                if (sewClone == null) return null;
                TraceThick("TryBuildThickSolid pass2 split start");
                // Pass two splits and connects open edges, then sews instead of calling
                // ConnectFaces and MakeShell.
                SplitLinearTJunctionEdges(sewClone, Precision.eps);
                TraceThick("TryBuildThickSolid pass2 connect open start");
                ConnectOpenEdgesSharingVertices(sewClone, Precision.eps, 0.0);
                TraceThick("TryBuildThickSolid pass2 sew start");
                // Sewing can yield several shells. The first one that becomes a valid solid is
                // returned, and the others are ignored.
                Shell[] sewn = Make3D.SewFaces(sewClone, false);
                TraceThick("TryBuildThickSolid pass2 sew done count=" + (sewn != null ? sewn.Length : 0));
                if (sewn != null)
                {
                    for (int i = 0; i < sewn.Length; i++)
                    {
                        Solid s = MakeSolidIfClosedAndConsistent(sewn[i]);
                        if (s != null) return s;
                    }
                }
            }
            catch (Exception e)
            {
                TraceThick("TryBuildThickSolid pass2 exception=" + e.GetType().Name + ": " + e.Message);
            }

            // IXVITO_SKIP_THICK_ROBUST is read with the same rules as the sew switch.
            bool skipRobust = false;
            // Read in the same way as the sewing switch. A missing variable or a read failure
            // leaves the robust step enabled.
            try
            {
                string v = Environment.GetEnvironmentVariable("IXVITO_SKIP_THICK_ROBUST");
                skipRobust = v == "1" || string.Equals(v, "true", StringComparison.OrdinalIgnoreCase);
            }
            catch { }
            TraceThick("TryBuildThickSolid robust start");
            if (skipRobust)
            {
                TraceThick("TryBuildThickSolid robust skipped by env");
                return null;
            }
            // The same complexity and budget gate as pass two, evaluated again because time has
            // passed since then.
            if (skipExpensive || ThickBudgetExceeded(budgetWatch, skipExpensive))
            {
                TraceThick("TryBuildThickSolid robust skipped for complex/budget");
                return null;
            }
            // The robust builder gets the caller's original face list.
            return TryMakeClosedThickSolid(faces);
        }

        /// <summary>
        /// Runs at most six rounds. Each round rescans the shell's open edges, picks the pair with
        /// the smallest sampled gap, and rewires one edge of the pair onto the other. Returns true
        /// if any round changed an edge, even when the shell is still open. Stops when fewer than 2
        /// or more than 24 open edges remain, when no pair qualifies, when a replacement fails or
        /// throws, or when a round does not lower the open-edge count.
        /// </summary>
        private static bool TryConnectCoincidentOpenEdgePairs(Shell shell, double fallbackTolerance)
        {
            if (shell == null) return false;
            bool changed = false;
            for (int attempt = 0; attempt < 6; attempt++)
            {
                Edge[] openEdges = shell.OpenEdges;
                // The upper bound keeps the quadratic pair scan small. For example, 24 edges give
                // 276 pairs per round.
                if (openEdges == null || openEdges.Length < 2 || openEdges.Length > 24) break;
                // The tolerance is recomputed every round because it depends on the current shell
                // extent.
                double tolerance = GetLocalOpenEdgePairTolerance(shell, fallbackTolerance);
                Edge bestFirst = null;
                Edge bestSecond = null;
                double bestDistance = double.MaxValue;
                for (int i = 0; i < openEdges.Length; i++)
                {
                    for (int j = i + 1; j < openEdges.Length; j++)
                    {
                        if (!TryGetCoincidentOpenEdgeDistance(openEdges[i], openEdges[j], tolerance, out double maxDistance)) continue;
                        // A strict less-than keeps the earliest pair found among equal distances.
                        if (maxDistance < bestDistance)
                        {
                            bestDistance = maxDistance;
                            bestFirst = openEdges[i];
                            bestSecond = openEdges[j];
                        }
                    }
                }
                if (bestFirst == null || bestSecond == null) break;

                // The edge with the higher geometry score survives, and its partner is replaced on
                // the partner's face.
                Edge keep = ChooseOpenEdgeToKeep(bestFirst, bestSecond);
                Edge replace = ReferenceEquals(keep, bestFirst) ? bestSecond : bestFirst;
                int before = openEdges.Length;
                try
                {
                    // A direct edge replacement is tried first. The intersection-based replacement
                    // runs only if that fails, and if both fail the loop stops.
                    if (!TryReplaceFaceEdgeChecked(replace.PrimaryFace, replace, keep, tolerance, "TryBuildThickSolid coincident open pair", 0.0) &&
                        !TryReplaceOpenEdgePairWithIntersection(replace, keep, tolerance, "TryBuildThickSolid coincident open pair"))
                    {
                        break;
                    }
                    // The surviving edge now borders a new face, so its 2D curves are rebuilt for
                    // each face it has.
                    if (keep.PrimaryFace != null) keep.RecalcCurve2D(keep.PrimaryFace);
                    if (keep.SecondaryFace != null) keep.RecalcCurve2D(keep.SecondaryFace);
                    int after = shell.OpenEdges?.Length ?? int.MaxValue;
                    TraceThick("TryBuildThickSolid coincident open pair connected distance=" + bestDistance.ToString("R") + " open " + before + " -> " + after);
                    changed = true;
                    // Stops when a round made no progress. For example, 6 open edges before and 6
                    // after ends the loop, while 6 to 4 allows another round.
                    if (after >= before) break;
                }
                catch (Exception e)
                {
                    TraceThick("TryBuildThickSolid coincident open pair exception=" + e.GetType().Name + ": " + e.Message);
                    break;
                }
            }
            return changed;
        }

        /// <summary>
        /// Accepts only two open edges (no secondary face) on different primary faces, both with 3D
        /// curves. On success, maxDistance holds the largest gap among five sample pairs. Any
        /// exception while evaluating the curves gives false instead of propagating.
        /// </summary>
        private static bool TryGetCoincidentOpenEdgeDistance(Edge first, Edge second, double tolerance, out double maxDistance)
        {
            maxDistance = double.MaxValue;
            if (first == null || second == null) return false;
            if (first.PrimaryFace == null || second.PrimaryFace == null) return false;
            if (ReferenceEquals(first.PrimaryFace, second.PrimaryFace)) return false;
            if (first.SecondaryFace != null || second.SecondaryFace != null) return false;
            if (first.Curve3D == null || second.Curve3D == null) return false;

            GeoPoint firstStart;
            GeoPoint firstEnd;
            GeoPoint secondStart;
            GeoPoint secondEnd;
            try
            {
                firstStart = first.Curve3D.StartPoint;
                firstEnd = first.Curve3D.EndPoint;
                secondStart = second.Curve3D.StartPoint;
                secondEnd = second.Curve3D.EndPoint;
            }
            catch
            {
                return false;
            }

            // The | operator between points is used as their distance. Endpoint gaps are summed
            // both for matching directions and for opposite directions.
            double sameDistance = firstStart | secondStart;
            sameDistance += firstEnd | secondEnd;
            double reverseDistance = firstStart | secondEnd;
            reverseDistance += firstEnd | secondStart;
            // The pairing with the smaller endpoint sum decides whether the second curve is
            // sampled backwards.
            bool reversed = reverseDistance < sameDistance;
            // Both endpoint gaps together may use up to twice the tolerance. For example, with
            // tolerance 0.01, gaps of 0.012 and 0.007 (sum 0.019) pass this gate.
            if (Math.Min(sameDistance, reverseDistance) > 2.0 * tolerance) return false;

            // Curves are compared at five parameter fractions. When reversed, fraction t on the
            // first curve meets 1 − t on the second, so 0.25 pairs with 0.75.
            double[] samples = new double[] { 0.0, 0.25, 0.5, 0.75, 1.0 };
            maxDistance = 0.0;
            for (int i = 0; i < samples.Length; i++)
            {
                double t = samples[i];
                double secondT = reversed ? 1.0 - t : t;
                GeoPoint p1;
                GeoPoint p2;
                try
                {
                    p1 = first.Curve3D.PointAt(t);
                    p2 = second.Curve3D.PointAt(secondT);
                }
                catch
                {
                    return false;
                }
                maxDistance = Math.Max(maxDistance, p1 | p2);
                // Rejects as soon as any sample gap exceeds the tolerance, even though the
                // endpoint gate allowed up to double.
                if (maxDistance > tolerance) return false;
            }
            return true;
        }

        /// <summary>
        /// Handles only a shell with exactly two open edges. After checking them with
        /// AreCoincidentOpenEdges, it rewires one onto the other and returns true only if the shell
        /// then has no open edges. It returns false when a replacement happened but edges remain
        /// open.
        /// </summary>
        private static bool TryConnectSingleCoincidentOpenEdgePair(Shell shell, double fallbackTolerance)
        {
            if (shell == null) return false;
            Edge[] openEdges = shell.OpenEdges;
            if (openEdges == null || openEdges.Length != 2) return false;

            Edge keep = ChooseOpenEdgeToKeep(openEdges[0], openEdges[1]);
            Edge replace = ReferenceEquals(keep, openEdges[0]) ? openEdges[1] : openEdges[0];
            // The same extent-based tolerance as the multi-pair stitching.
            double tolerance = GetLocalOpenEdgePairTolerance(shell, fallbackTolerance);
            if (!AreCoincidentOpenEdges(keep, replace, tolerance))
            {
                TraceThick("TryBuildThickSolid local coincident open pair rejected tolerance=" + tolerance.ToString("R"));
                return false;
            }

            try
            {
                if (!TryReplaceFaceEdgeChecked(replace.PrimaryFace, replace, keep, tolerance, "TryBuildThickSolid local coincident open pair", 0.0) &&
                    !TryReplaceOpenEdgePairWithIntersection(replace, keep, tolerance, "TryBuildThickSolid local coincident open pair"))
                {
                    return false;
                }

                if (keep.PrimaryFace != null) keep.RecalcCurve2D(keep.PrimaryFace);
                if (keep.SecondaryFace != null) keep.RecalcCurve2D(keep.SecondaryFace);

                int newOpenCount = shell.OpenEdges?.Length ?? int.MaxValue;
                TraceThick("TryBuildThickSolid local coincident open pair connected open=" + newOpenCount);
                // Success means the shell is fully closed, not just that an edge was replaced.
                return newOpenCount == 0;
            }
            catch (Exception e)
            {
                TraceThick("TryBuildThickSolid local coincident open pair exception=" + e.GetType().Name + ": " + e.Message);
                return false;
            }
        }

        /// <summary>
        /// A null argument yields the other edge. Equal scores keep the first edge.
        /// </summary>
        private static Edge ChooseOpenEdgeToKeep(Edge first, Edge second)
        {
            if (first == null) return second;
            if (second == null) return first;
            int firstScore = OpenEdgeKeepScore(first);
            int secondScore = OpenEdgeKeepScore(second);
            return firstScore >= secondScore ? first : second;
        }

        /// <summary>
        /// Only one surface bonus applies, because the surface checks form an else-if chain. Curve
        /// bonuses are added separately. For example, an edge on a NurbsSurface with a BSpline
        /// curve scores 40, and an edge on a face of any other surface type with a line scores 0,
        /// so the NURBS edge is kept.
        /// </summary>
        private static int OpenEdgeKeepScore(Edge edge)
        {
            int score = 0;
            ISurface surface = edge?.PrimaryFace?.Surface;
            if (surface is NurbsSurface) score += 30;
            else if (surface is SurfaceOfLinearExtrusion) score += 20;
            else if (surface is OffsetSurface) score += 15;
            if (edge?.Curve3D is BSpline) score += 10;
            if (edge?.Curve3D is Ellipse) score += 5;
            return score;
        }

        /// <summary>
        /// Returns 5e-5 times the shell extent, which is capped by twice the fuzzy tolerance when
        /// one is given and floored at 1000·Precision.eps. An empty extent, or one that fails to
        /// compute, counts as size 1, and sizes below 1 are raised to 1. For example, size 200
        /// gives 0.01; with a fuzzy tolerance of 0.003 the cap is 0.006, so the result is 0.006.
        /// </summary>
        private static double GetLocalOpenEdgePairTolerance(Shell shell, double fallbackTolerance)
        {
            BoundingCube extent = BoundingCube.EmptyBoundingCube;
            try
            {
                extent = shell.GetExtent(0.0);
            }
            catch
            {
            }
            double size = extent.IsEmpty ? 1.0 : Math.Max(extent.Size, 1.0);
            double tolerance = size * 0.00005;
            double fallback = fallbackTolerance > Precision.eps ? fallbackTolerance * 2.0 : tolerance;
            return Math.Max(Precision.eps * 1000.0, Math.Min(tolerance, fallback));
        }

        /// <summary>
        /// Applies the same endpoint and five-sample test as TryGetCoincidentOpenEdgeDistance but
        /// traces the reason for each rejection. It does not catch exceptions from curve evaluation
        /// itself.
        /// </summary>
        private static bool AreCoincidentOpenEdges(Edge first, Edge second, double tolerance)
        {
            if (first == null || second == null) return false;
            if (first.PrimaryFace == null || second.PrimaryFace == null)
            {
                TraceThick("TryBuildThickSolid local pair reject: null primary face");
                return false;
            }
            if (ReferenceEquals(first.PrimaryFace, second.PrimaryFace))
            {
                TraceThick("TryBuildThickSolid local pair reject: same primary face");
                return false;
            }
            if (first.SecondaryFace != null || second.SecondaryFace != null)
            {
                TraceThick("TryBuildThickSolid local pair reject: not open pair");
                return false;
            }
            if (first.Curve3D == null || second.Curve3D == null)
            {
                TraceThick("TryBuildThickSolid local pair reject: null curve");
                return false;
            }

            GeoPoint firstStart = first.Curve3D.StartPoint;
            GeoPoint firstEnd = first.Curve3D.EndPoint;
            GeoPoint secondStart = second.Curve3D.StartPoint;
            GeoPoint secondEnd = second.Curve3D.EndPoint;
            double sameDistance = firstStart | secondStart;
            sameDistance += firstEnd | secondEnd;
            double reverseDistance = firstStart | secondEnd;
            reverseDistance += firstEnd | secondStart;
            bool reversed = reverseDistance < sameDistance;
            // The endpoint sum may reach twice the tolerance, while each sample below must stay
            // within the tolerance itself.
            if (Math.Min(sameDistance, reverseDistance) > 2.0 * tolerance)
            {
                TraceThick("TryBuildThickSolid local pair reject: endpoints same=" + sameDistance.ToString("R") + " reverse=" + reverseDistance.ToString("R") + " tolerance=" + tolerance.ToString("R"));
                return false;
            }

            double[] samples = new double[] { 0.0, 0.25, 0.5, 0.75, 1.0 };
            double maxDistance = 0.0;
            for (int i = 0; i < samples.Length; i++)
            {
                double t = samples[i];
                double secondT = reversed ? 1.0 - t : t;
                GeoPoint p1 = first.Curve3D.PointAt(t);
                GeoPoint p2 = second.Curve3D.PointAt(secondT);
                double distance = p1 | p2;
                maxDistance = Math.Max(maxDistance, distance);
                if (maxDistance > tolerance)
                {
                    TraceThick("TryBuildThickSolid local pair reject: sample t=" + t.ToString("R") + " maxDistance=" + maxDistance.ToString("R") + " tolerance=" + tolerance.ToString("R"));
                    return false;
                }
            }
            TraceThick("TryBuildThickSolid local coincident open pair distance=" + maxDistance.ToString("R") + " tolerance=" + tolerance.ToString("R"));
            return true;
        }

        /// <summary>
        /// Attaches open edges to another planar face of the shell that contains them, making that
        /// face the edge's secondary face. It works only with 1 to 12 open edges and returns true
        /// if at least one edge was attached.
        /// </summary>
        private static bool TryAttachOpenEdgesToContainingPlanarFaces(Shell shell)
        {
            if (shell == null || shell.Faces == null) return false;
            Edge[] openEdges = shell.OpenEdges;
            if (openEdges == null || openEdges.Length == 0 || openEdges.Length > 12) return false;

            BoundingCube extent = shell.GetExtent(0.0);
            double size = extent.IsEmpty ? 1.0 : Math.Max(extent.Size, 1.0);
            // The tolerance scales with the extent and is floored at Precision.eps. For example,
            // size 1000 gives 1e-4, and the plane-distance gate below is then 0.01.
            double tolerance = Math.Max(Precision.eps, size * 1e-7);
            Face[] faces = shell.Faces;
            Plane[] planes = new Plane[faces.Length];
            SimpleShape[] projections = new SimpleShape[faces.Length];
            bool[] planar = new bool[faces.Length];
            for (int f = 0; f < faces.Length; f++)
            {
                // A face counts as planar only if both its plane and its projected 2D shape can be
                // obtained. The projected shape is later used to test containment.
                planar[f] = TryGetPlanarFacePlane(faces[f], tolerance, out planes[f]) && TryProjectFaceToPlaneShape(faces[f], planes[f], tolerance, out projections[f]);
            }

            int attached = 0;
            for (int e = 0; e < openEdges.Length; e++)
            {
                Edge edge = openEdges[e];
                // Only open edges with a primary face and a 3D curve are considered.
                if (edge == null || edge.SecondaryFace != null || edge.Curve3D == null || edge.PrimaryFace == null) continue;
                GeoPoint start = edge.Curve3D.StartPoint;
                GeoPoint mid = edge.Curve3D.PointAt(0.5);
                GeoPoint end = edge.Curve3D.EndPoint;

                for (int f = 0; f < faces.Length; f++)
                {
                    Face face = faces[f];
                    // An edge is never attached back to its own primary face.
                    if (!planar[f] || face == null || ReferenceEquals(face, edge.PrimaryFace)) continue;
                    Plane plane = planes[f];
                    // Start, midpoint and end must all lie within 100 times the tolerance of the
                    // plane.
                    if (Math.Abs(plane.Distance(start)) > tolerance * 100.0 ||
                        Math.Abs(plane.Distance(mid)) > tolerance * 100.0 ||
                        Math.Abs(plane.Distance(end)) > tolerance * 100.0) continue;

                    PlaneSurface planeSurface = new PlaneSurface(plane);
                    GeoPoint2D start2D = planeSurface.PositionOf(start);
                    GeoPoint2D mid2D = planeSurface.PositionOf(mid);
                    GeoPoint2D end2D = planeSurface.PositionOf(end);
                    // A point that lies on the border or inside the face outline is accepted. Only
                    // a point that lies outside it rejects that face.
                    if (projections[f].GetPosition(start2D, tolerance) == Border.Position.Outside ||
                        projections[f].GetPosition(mid2D, tolerance) == Border.Position.Outside ||
                        projections[f].GetPosition(end2D, tolerance) == Border.Position.Outside)
                    {
                        continue;
                    }

                    try
                    {
                        ICurve2D curve = planeSurface.GetProjectedCurve(edge.Curve3D, 0.0);
                        if (curve == null) continue;
                        // The secondary use runs opposite to the primary use, so the two faces
                        // traverse the shared edge in opposite directions.
                        edge.SetSecondary(face, curve, !edge.Forward(edge.PrimaryFace));
                        attached++;
                    }
                    catch
                    {
                        continue;
                    }
                    // Each edge is attached to the first face that qualifies. If projecting or
                    // attaching throws, the next face is tried.
                    break;
                }
            }

            if (attached > 0) TraceThick("TryBuildThickSolid contained open-edge attached=" + attached + " openAfter=" + (shell.OpenEdges?.Length ?? -1));
            return attached > 0;
        }

        /// <summary>
        /// Needs a positive wall thickness and 1 to 12 open edges. It adds planar fill faces for
        /// small open loops to clones of the shell's faces, reconnects them, and then tries several
        /// ways to obtain a solid, in order: removing duplicate open edges, removing the faces that
        /// own the open boundary, a direct check, and a single-pair stitch.
        /// </summary>
        private static Solid TryBuildThickSolidWithSmallOpenLoopPatches(Shell connected, double wallThickness, double fuzzyConnectTolerance)
        {
            if (connected == null || connected.Faces == null) return null;
            if (wallThickness <= Precision.eps) return null;
            int openCount = connected.OpenEdges?.Length ?? 0;
            if (openCount == 0 || openCount > 12) return null;

            List<Face> patched = new List<Face>(connected.Faces.Length + 4);
            for (int i = 0; i < connected.Faces.Length; i++)
            {
                // Any face that is null or fails to clone aborts patching.
                Face clone = connected.Faces[i]?.Clone() as Face;
                if (clone == null) return null;
                patched.Add(clone);
            }

            int beforeCount = patched.Count;
            int added = TryAddSmallPlanarOpenLoopFillFaces(patched, wallThickness, false);
            TraceThick("TryBuildThickSolid open-loop patch added=" + added + " faces=" + patched.Count + " openBefore=" + openCount);
            // Null is returned when no fill face was added.
            if (added <= 0 || patched.Count == beforeCount) return null;

            // The patched list is cloned again so that the connection steps below operate on a
            // consistent set of faces.
            Face[] cloned = CloneConsistentFaces(patched);
            if (cloned == null) return null;
            try
            {
                // The same split, degenerate-removal and connection sequence as pass one, applied
                // to the patched faces.
                SplitLinearTJunctionEdges(cloned, Precision.eps);
                RemoveDegenerateEdgesFromFaces(cloned, Precision.eps);
                ConnectFaces(cloned, Precision.eps, 0.0);
                ConnectOpenEdgesSharingVertices(cloned, Precision.eps, 0.0);
                RemoveDegenerateEdgesFromFaces(cloned, Precision.eps);

                Shell shell = MakeShell(cloned, false);
                TraceThick("TryBuildThickSolid open-loop patch shell open=" + (shell?.OpenEdges?.Length ?? -1) + " closed=" + (shell != null && shell.IsClosed));
                TraceOpenEdgesForThick(shell);

                // The duplicate-edge removal is tried before the owner-face removal, and both
                // before the plain closed-and-consistent check.
                Solid duplicateRemoved = TryRemoveDuplicateOpenEdges(shell);
                if (duplicateRemoved != null) return duplicateRemoved;

                Solid ownerRemoved = TryRemoveOpenBoundaryOwnerFaces(shell);
                if (ownerRemoved != null) return ownerRemoved;

                Solid solid = MakeSolidIfClosedAndConsistent(shell);
                TraceThick("TryBuildThickSolid open-loop patch solid=" + (solid == null ? "null" : "ok"));
                if (solid != null) return solid;

                // Passes the fuzzy tolerance through, so the pair tolerance is capped by twice
                // that value.
                if (TryConnectSingleCoincidentOpenEdgePair(shell, fuzzyConnectTolerance))
                {
                    solid = MakeSolidIfClosedAndConsistent(shell);
                    TraceThick("TryBuildThickSolid open-loop patch local pair solid=" + (solid == null ? "null" : "ok"));
                    if (solid != null) return solid;
                }
            }
            catch (Exception e)
            {
                TraceThick("TryBuildThickSolid open-loop patch exception=" + e.GetType().Name + ": " + e.Message);
            }

            return null;
        }

        /// <summary>
        /// Reconnects fresh clones of the original faces at the given tolerance, repairs the order
        /// of the face loops, and returns the shell as a solid if it is closed and consistent.
        /// Returns null otherwise, or on any exception.
        /// </summary>
        private static Solid TryBuildThickSolidWithLimitedTolerance(System.Collections.Generic.List<Face> faces, double tolerance)
        {
            Face[] limitedClone = CloneConsistentFaces(faces);
            if (limitedClone == null) return null;
            try
            {
                TraceThick("TryBuildThickSolid limited tolerance=" + tolerance.ToString("R"));
                TraceThick("TryBuildThickSolid limited connect faces start");
                // The given tolerance is passed as both tolerance arguments of ConnectFaces,
                // unlike pass one, which passes Precision.eps and zero.
                ConnectFaces(limitedClone, tolerance, tolerance);
                TraceThick("TryBuildThickSolid limited connect faces done");
                TraceThick("TryBuildThickSolid limited connect open start");
                // The first tolerance is one hundredth of the given one, floored at Precision.eps.
                // For example, 0.05 gives 0.0005 here, with 0.05 as the second argument.
                ConnectOpenEdgesSharingVertices(
                    limitedClone,
                    Math.Max(Precision.eps, tolerance / 100.0),
                    tolerance);
                TraceThick("TryBuildThickSolid limited connect open done");
                TraceThick("TryBuildThickSolid limited repair loop order start");
                // Loop orders are repaired after both connection steps and before the shell is
                // built.
                RepairFaceLoopOrders(limitedClone);
                TraceThick("TryBuildThickSolid limited repair loop order done");
                Shell shell = MakeShell(limitedClone, false);
                TraceThick("TryBuildThickSolid limited open=" + (shell?.OpenEdges?.Length ?? -1) + " closed=" + (shell != null && shell.IsClosed));
                TraceOpenEdgesForThick(shell);
                Solid solid = MakeSolidIfClosedAndConsistent(shell);
                TraceThick("TryBuildThickSolid limited solid=" + (solid == null ? "null" : "ok"));
                return solid;
            }
            catch (Exception e)
            {
                TraceThick("TryBuildThickSolid limited exception=" + e.GetType().Name + ": " + e.Message);
                return null;
            }
        }

        /// <summary>
        /// First rebuilds edge-to-face links from the faces that actually list each edge. Then, in
        /// every loop, it swaps each edge that is not usable on its face for a new edge built for
        /// that face. Returns the total number of links changed and edges replaced.
        /// </summary>
        private static int NormalizeFaceEdgeOwnership(Face[] faces)
        {
            if (faces == null) return 0;
            int reassigned = ReassignSharedEdgeOwnership(faces);
            int replaced = 0;
            for (int faceIdx = 0; faceIdx < faces.Length; faceIdx++)
            {
                Face face = faces[faceIdx];
                if (face == null || face.Surface == null) continue;
                try
                {
                    Edge[] outline = face.OutlineEdges;
                    if (outline == null || outline.Length == 0) continue;
                    // The outline and hole arrays are edited in place, so the same arrays are
                    // passed to Set afterwards.
                    bool faceChanged = NormalizeFaceEdgeLoopOwnership(face, outline, ref replaced);
                    Edge[][] holes = new Edge[face.HoleCount][];
                    for (int h = 0; h < holes.Length; h++)
                    {
                        holes[h] = face.HoleEdges(h);
                        if (holes[h] == null || holes[h].Length == 0) continue;
                        faceChanged |= NormalizeFaceEdgeLoopOwnership(face, holes[h], ref replaced);
                    }
                    // Set runs only when some loop of this face had an edge replaced.
                    if (faceChanged) face.Set(face.Surface, outline, holes, false, true);
                }
                catch (Exception e)
                {
                    // A failure on one face is traced and the remaining faces are still processed.
                    TraceThick("NormalizeFaceEdgeOwnership face[" + faceIdx + "] exception=" + e.GetType().Name + ": " + e.Message);
                }
            }
            if (reassigned > 0 || replaced > 0) TraceThick("NormalizeFaceEdgeOwnership reassigned=" + reassigned + " replaced=" + replaced);
            return reassigned + replaced;
        }

        /// <summary>
        /// Maps each edge to the distinct faces whose AllEdges contain it, in face-array order. For
        /// an edge with one or two owning faces, the first becomes primary and the second becomes
        /// secondary, and a lone owner loses any stale secondary face. Edges with more than two
        /// owners are left untouched, and the first 12 of them are traced when traceOverused is
        /// set. Returns how many edges ended with a different primary or secondary face.
        /// </summary>
        private static int ReassignSharedEdgeOwnership(Face[] faces, bool traceOverused = true)
        {
            System.Collections.Generic.Dictionary<Edge, System.Collections.Generic.List<Face>> edgeFaces =
                new System.Collections.Generic.Dictionary<Edge, System.Collections.Generic.List<Face>>();
            System.Collections.Generic.Dictionary<Face, int> faceIndex = new System.Collections.Generic.Dictionary<Face, int>();
            for (int i = 0; i < faces.Length; i++)
            {
                Face face = faces[i];
                if (face == null) continue;
                faceIndex[face] = i;
                Edge[] allEdges = null;
                // A face whose edge list throws or is null is skipped, but it stays in faceIndex
                // for trace output.
                try { allEdges = face.AllEdges; } catch { allEdges = null; }
                if (allEdges == null) continue;
                for (int j = 0; j < allEdges.Length; j++)
                {
                    Edge edge = allEdges[j];
                    if (edge == null) continue;
                    System.Collections.Generic.List<Face> owners;
                    if (!edgeFaces.TryGetValue(edge, out owners))
                    {
                        owners = new System.Collections.Generic.List<Face>();
                        edgeFaces[edge] = owners;
                    }
                    if (!owners.Contains(face)) owners.Add(face);
                }
            }

            int changed = 0;
            int overusedTraced = 0;
            foreach (System.Collections.Generic.KeyValuePair<Edge, System.Collections.Generic.List<Face>> pair in edgeFaces)
            {
                if (pair.Value.Count == 0) continue;
                if (pair.Value.Count > 2)
                {
                    // At most 12 overused edges are traced per call, to keep the log short.
                    if (traceOverused && overusedTraced < 12)
                    {
                        string indices = "";
                        for (int k = 0; k < pair.Value.Count; k++)
                        {
                            if (k > 0) indices += ",";
                            int idx;
                            indices += faceIndex.TryGetValue(pair.Value[k], out idx) ? idx.ToString() : "?";
                        }
                        TraceThick("ReassignSharedEdgeOwnership overused edge faces=" + pair.Value.Count + " indices=" + indices + " curve=" + (pair.Key.Curve3D?.GetType().Name ?? "null") + " start=" + (pair.Key.Curve3D?.StartPoint.ToString() ?? "null") + " end=" + (pair.Key.Curve3D?.EndPoint.ToString() ?? "null"));
                        overusedTraced++;
                    }
                    continue;
                }

                Edge edge3D = pair.Key;
                Face primary = pair.Value[0];
                if (edge3D == null || primary == null || edge3D.Curve3D == null) continue;
                // An edge with a single owner that is already both its primary and its secondary
                // face is left as it is.
                if (pair.Value.Count == 1 && ReferenceEquals(edge3D.PrimaryFace, primary) && ReferenceEquals(edge3D.SecondaryFace, primary)) continue;

                ICurve2D primaryCurve;
                bool primaryForward;
                // If no 2D curve can be made for the primary face, or for the secondary face
                // below, the edge keeps its old links.
                if (!TryMakeCurve2DForFaceBoundary(primary, edge3D, out primaryCurve, out primaryForward)) continue;
                Face secondary = null;
                ICurve2D secondaryCurve = null;
                bool secondaryForward = true;
                if (pair.Value.Count == 2)
                {
                    secondary = pair.Value[1];
                    if (!TryMakeCurve2DForFaceBoundary(secondary, edge3D, out secondaryCurve, out secondaryForward)) continue;
                }

                Face oldPrimary = edge3D.PrimaryFace;
                Face oldSecondary = edge3D.SecondaryFace;
                try
                {
                    edge3D.SetPrimary(primary, primaryCurve, primaryForward);
                    if (secondary != null)
                    {
                        edge3D.SetSecondary(secondary, secondaryCurve, secondaryForward);
                    }
                    else if (edge3D.SecondaryFace != null)
                    {
                        edge3D.RemoveSecondaryFace();
                    }
                    // The count rises only when a face reference actually changed, not when the
                    // same faces are set again.
                    if (!ReferenceEquals(oldPrimary, edge3D.PrimaryFace) || !ReferenceEquals(oldSecondary, edge3D.SecondaryFace)) changed++;
                }
                catch
                {
                }
            }
            return changed;
        }

        /// <summary>
        /// Replaces, inside the given loop array, every edge that is not usable on the face with a
        /// new edge built for that face. It adds the number of replacements to replaced and returns
        /// whether any edge was swapped.
        /// </summary>
        private static bool NormalizeFaceEdgeLoopOwnership(Face face, Edge[] loop, ref int replaced)
        {
            bool changed = false;
            for (int i = 0; i < loop.Length; i++)
            {
                Edge edge = loop[i];
                if (IsUsableEdgeOnFace(edge, face)) continue;
                Edge replacement = CloneEdgeForFaceBoundary(face, edge);
                if (replacement == null) continue;
                loop[i] = replacement;
                replaced++;
                changed = true;
            }
            return changed;
        }

        /// <summary>
        /// An edge is usable on a face only if that face is its primary or secondary face and the
        /// edge yields a 2D curve and both vertices for it. Any exception counts as unusable.
        /// </summary>
        private static bool IsUsableEdgeOnFace(Edge edge, Face face)
        {
            if (edge == null || face == null) return false;
            if (!ReferenceEquals(edge.PrimaryFace, face) && !ReferenceEquals(edge.SecondaryFace, face)) return false;
            try
            {
                if (edge.Curve2D(face) == null) return false;
                if (edge.StartVertex(face) == null || edge.EndVertex(face) == null) return false;
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Builds a new Edge from a clone of the source's 3D curve and a 2D curve made for this
        /// face. The source edge is only read here. Returns null if the face or curve is missing,
        /// if the 2D curve cannot be made, or on any exception.
        /// </summary>
        private static Edge CloneEdgeForFaceBoundary(Face face, Edge source)
        {
            if (face == null || face.Surface == null || source == null || source.Curve3D == null) return null;
            try
            {
                ICurve curve3D = source.Curve3D.Clone() as ICurve;
                ICurve2D curve2D;
                bool forward;
                if (!TryMakeCurve2DForFaceBoundary(face, source, out curve2D, out forward)) return null;
                return new Edge(face, curve3D, face, curve2D, forward);
            }
            catch (Exception e)
            {
                TraceThick("CloneEdgeForFaceBoundary exception=" + e.GetType().Name + ": " + e.Message);
                return null;
            }
        }
        #endregion
    }
}
