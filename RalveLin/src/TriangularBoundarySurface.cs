/*
 * Evaluates a three-sided surface patch over the parameter triangle u ≥ 0, v ≥ 0, u + v ≤ 1, whose
 * edges v = 0, u = 0 and u + v = 1 follow the bottom, left and diagonal curves, with the diagonal
 * running from the bottom's end at (1,0) to the left's end at (0,1). PointAt sends inside points
 * to PointAtTriangle, which either adds cross-boundary corrections to a side-vertex base blend or
 * evaluates a Hermite patch collapsed onto one corner. Points with u + v > 1 are extrapolated
 * linearly. Corrections and other derived data are built lazily under one lock in non-serialized
 * fields, which every method here that changes curves or supports clears. Directions mostly come
 * from finite differences of PointAt, and PositionOf inverts PointAt by sampling followed by
 * Gauss–Newton steps.
 */
using System;
using System.Runtime.Serialization;
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.UserInterface;

namespace RalveLin
{
    /// <summary>
    /// A three-sided surface patch defined by three boundary curves. Optional support surfaces
    /// along the boundaries adjust the cross-boundary directions of the patch.
    /// </summary>
    [Serializable]
    internal sealed class TriangularBoundarySurface : GeneralSweptCurve, ISerializable, IDeserializationCallback, IExportStep
    {
        /// <summary>
        /// Edge v = 0, from corner 0 at (0,0) to corner 1 at (1,0); the constructors and CopyData
        /// store clones, and Modify stores transformed clones, never the caller's instance.
        /// </summary>
        private ICurve bottom;
        /// <summary>
        /// Edge u + v = 1, parameterized so that diagonal(t) sits at (1 − t, t): it starts at the
        /// bottom's end and ends at the left's end, which PointAtTriangleBase, PositionOf and
        /// Make3dCurve all assume.
        /// </summary>
        private ICurve diagonal;
        /// <summary>
        /// Edge u = 0, from corner 0 at (0,0) to corner 2 at (0,1).
        /// </summary>
        private ICurve left;
        /// <summary>
        /// Optional surfaces whose tangent planes receive the cross-boundary direction along the
        /// matching edge; null leaves that edge uncorrected, and when all three are null
        /// PointAtTriangle returns the plain base.
        /// </summary>
        private ISurface bottomSupport;
        private ISurface diagonalSupport;
        private ISurface leftSupport;
        /// <summary>
        /// Corner index for the Duffy candidate and the collapsed Hermite patch: 0 is the bottom's
        /// start, 1 the bottom's end, 2 the left's end. Values outside 0..2 read from a stream are
        /// replaced by SelectCollapsedVertex.
        /// </summary>
        private int collapsedVertex;
        /// <summary>
        /// When true, PointAtTriangle evaluates the collapsed Hermite patch and ignores supports
        /// through the base path; the main constructor then fixes collapsedVertex at 2.
        /// </summary>
        private bool useCollapsedHermite;
        /// <summary>
        /// Samples per edge in the correction tables, taken at t = i / 128 so that i = 0 and i =
        /// 128 land exactly on the edge ends.
        /// </summary>
        private const int TangentCorrectionSampleCount = 129;
        [NonSerialized]
        private GeoVector[] bottomTangentCorrections;
        [NonSerialized]
        private GeoVector[] diagonalTangentCorrections;
        [NonSerialized]
        private GeoVector[] leftTangentCorrections;
        [NonSerialized]
        private object tangentCorrectionSync;
        [NonSerialized]
        private GeoPoint[] fanMidpoints;
        [NonSerialized]
        private GeoVector[] fanStartDirections;
        [NonSerialized]
        private GeoPoint fanCenter;
        [NonSerialized]
        private GeoVector fanNormal;
        /// <summary>
        /// Degree of the triangular Bézier net in smoothBaseControls, giving 13 controls along each
        /// edge.
        /// </summary>
        private const int SmoothBaseDegree = 12;
        /// <summary>
        /// Control net indexed [i, j] with third index 12 − i − j; entries with i + j &gt; 12 are
        /// never written or read.
        /// </summary>
        [NonSerialized]
        private GeoPoint[,] smoothBaseControls;
        /// <summary>
        /// Per-edge Bézier controls from InterpolateBezierBoundary, kept alongside the net they
        /// seeded.
        /// </summary>
        [NonSerialized]
        private GeoPoint[] smoothBottomControls;
        [NonSerialized]
        private GeoPoint[] smoothDiagonalControls;
        [NonSerialized]
        private GeoPoint[] smoothLeftControls;
        /// <summary>
        /// Cached 4×4 table of values, derivatives and twist vectors for EvaluateCollapsedHermite;
        /// its row and column meaning is given there.
        /// </summary>
        [NonSerialized]
        private GeoVector[,] collapsedHermiteCorners;

        /// <summary>
        /// Builds a patch with no supports, so only the base blend and the scored collapsed corner
        /// apply.
        /// </summary>
        internal TriangularBoundarySurface(ICurve bottom, ICurve diagonal, ICurve left)
            : this(bottom, diagonal, left, null, null, null)
        {
        }

        /// <summary>
        /// Builds a patch whose supports shape the cross-boundary directions, using the corrected
        /// base path rather than the collapsed Hermite patch.
        /// </summary>
        internal TriangularBoundarySurface(ICurve bottom, ICurve diagonal, ICurve left,
            ISurface bottomSupport, ISurface diagonalSupport, ISurface leftSupport)
            : this(bottom, diagonal, left, bottomSupport, diagonalSupport, leftSupport, false)
        {
        }

        /// <summary>
        /// Clones every input, so later changes to the caller's curves or surfaces do not reach
        /// this patch.
        /// </summary>
        internal TriangularBoundarySurface(ICurve bottom, ICurve diagonal, ICurve left,
            ISurface bottomSupport, ISurface diagonalSupport, ISurface leftSupport,
            bool useCollapsedHermite)
            : base(bottom, left, true)
        {
            // Null boundaries raise ArgumentException; a null support is accepted and means that
            // edge gets no correction.
            if (bottom == null || diagonal == null || left == null)
                throw new System.ArgumentException("Triangular patch requires three boundaries.");
            this.bottom = bottom.Clone();
            this.diagonal = diagonal.Clone();
            this.left = left.Clone();
            this.bottomSupport = bottomSupport != null ? bottomSupport.Clone() : null;
            this.diagonalSupport = diagonalSupport != null ? diagonalSupport.Clone() : null;
            this.leftSupport = leftSupport != null ? leftSupport.Clone() : null;
            // The curves must already be stored because SelectCollapsedVertex samples them; in
            // Hermite mode the corner is fixed at 2, the left's end, instead of being scored.
            this.collapsedVertex = useCollapsedHermite ? 2 : SelectCollapsedVertex();
            this.useCollapsedHermite = useCollapsedHermite;
            // Caches start empty and the lock exists before any evaluation can run.
            InitializeTransientState();
            // Hands the stored clones of bottom and left to the base class, so it refers to this
            // object's own copies.
            ResetSweepDefinition(this.bottom, this.left, false);
        }

        /// <summary>
        /// Resets every non-serialized field to its empty state and creates a fresh lock; called by
        /// constructors and deserialization, and as a fallback wherever the lock is found null.
        /// </summary>
        private void InitializeTransientState()
        {
            tangentCorrectionSync = new object();
            bottomTangentCorrections = null;
            diagonalTangentCorrections = null;
            leftTangentCorrections = null;
            fanMidpoints = null;
            fanStartDirections = null;
            fanCenter = GeoPoint.Invalid;
            fanNormal = GeoVector.NullVector;
            smoothBaseControls = null;
            smoothBottomControls = null;
            smoothDiagonalControls = null;
            smoothLeftControls = null;
            collapsedHermiteCorners = null;
        }

        /// <summary>
        /// Drops every cached table so the next evaluation rebuilds from the current curves and
        /// supports. Must follow any change to those fields, because the caches are never compared
        /// against them.
        /// </summary>
        private void InvalidateTangentCorrections()
        {
            // A null lock means transient state was never set up; initializing it also clears the
            // caches before the lock is taken.
            if (tangentCorrectionSync == null) InitializeTransientState();
            // Taking the builders' lock means a build already in progress finishes before the
            // clear, not after it.
            lock (tangentCorrectionSync)
            {
                bottomTangentCorrections = null;
                diagonalTangentCorrections = null;
                leftTangentCorrections = null;
                fanMidpoints = null;
                fanStartDirections = null;
                fanCenter = GeoPoint.Invalid;
                fanNormal = GeoVector.NullVector;
                smoothBaseControls = null;
                smoothBottomControls = null;
                smoothDiagonalControls = null;
                smoothLeftControls = null;
                collapsedHermiteCorners = null;
            }
        }

        /// <summary>
        /// Treats two curves as the same edge when their end points agree within tolerance in
        /// either direction and their parameter midpoints lie within twice the tolerance; null on
        /// either side never matches. With tolerance 0.01, ends 0.008 apart and midpoints 0.015
        /// apart match.
        /// </summary>
        private static bool SameBoundary(ICurve first, ICurve second, double tolerance)
        {
            if (first == null || second == null) return false;
            // Each orientation is scored by the worse of its two endpoint gaps, and the better
            // orientation decides.
            double sameOrder = Math.Max(first.StartPoint | second.StartPoint, first.EndPoint | second.EndPoint);
            double reversed = Math.Max(first.StartPoint | second.EndPoint, first.EndPoint | second.StartPoint);
            if (Math.Min(sameOrder, reversed) > tolerance) return false;
            return (first.PointAt(0.5) | second.PointAt(0.5)) <= tolerance * 2.0;
        }

        /// <summary>
        /// Reports whether candidate coincides with one of the three edges, first by end points and
        /// then by 15 interior samples at t = 1/16 … 15/16, with the candidate's parameter mirrored
        /// when it runs the other way.
        /// </summary>
        internal bool ContainsExactBoundary(ICurve candidate, double tolerance)
        {
            if (candidate == null) return false;
            // Floors the tolerance at 1000·Precision.eps, so a zero tolerance still accepts
            // rounding-level differences.
            tolerance = Math.Max(tolerance, Precision.eps * 1000.0);
            return Matches(bottom) || Matches(diagonal) || Matches(left);

            bool Matches(ICurve boundary)
            {
                if (boundary == null) return false;
                double sameOrder = Math.Max(boundary.StartPoint | candidate.StartPoint,
                    boundary.EndPoint | candidate.EndPoint);
                double reversed = Math.Max(boundary.StartPoint | candidate.EndPoint,
                    boundary.EndPoint | candidate.StartPoint);
                // The orientation with the smaller worst endpoint gap decides whether candidate
                // samples are taken at 1 − u; on a tie the same-order reading is used.
                bool useReversed = reversed < sameOrder;
                if (Math.Min(sameOrder, reversed) > tolerance) return false;
                // Any interior sample beyond tolerance rejects this edge; unlike SameBoundary
                // there is no doubled tolerance for the interior.
                for (int index = 1; index < 16; ++index)
                {
                    double u = index / 16.0;
                    double v = useReversed ? 1.0 - u : u;
                    if ((boundary.PointAt(u) | candidate.PointAt(v)) > tolerance)
                        return false;
                }
                return true;
            }
        }

        /// <summary>
        /// Replaces the support of the first edge that SameBoundary matches, tested in the order
        /// bottom, diagonal, left; returns false and changes nothing when either argument is null
        /// or no edge matches.
        /// </summary>
        internal bool ReplaceBoundarySupport(ICurve boundary, ISurface replacement, double tolerance)
        {
            if (boundary == null || replacement == null) return false;
            tolerance = Math.Max(tolerance, Precision.eps * 1000.0);
            if (SameBoundary(bottom, boundary, tolerance))
            {
                // The replacement is cloned, and caches are cleared because the correction tables
                // and the collapsed-corner table depend on the supports.
                bottomSupport = replacement.Clone();
                InvalidateTangentCorrections();
                return true;
            }
            if (SameBoundary(diagonal, boundary, tolerance))
            {
                diagonalSupport = replacement.Clone();
                InvalidateTangentCorrections();
                return true;
            }
            if (SameBoundary(left, boundary, tolerance))
            {
                leftSupport = replacement.Clone();
                InvalidateTangentCorrections();
                return true;
            }
            return false;
        }

        /// <summary>
        /// Reads the three edges under fixed keys; supports, corner index and mode flag are
        /// optional, so streams written without them still load.
        /// </summary>
        private TriangularBoundarySurface(SerializationInfo info, StreamingContext context)
            : base(info, context)
        {
            bottom = (ICurve)info.GetValue("TriangleBottom", typeof(ICurve));
            diagonal = (ICurve)info.GetValue("TriangleDiagonal", typeof(ICurve));
            left = (ICurve)info.GetValue("TriangleLeft", typeof(ICurve));
            // A missing support key raises SerializationException here; in that case only that
            // support becomes null.
            try
            {
                bottomSupport = (ISurface)info.GetValue("TriangleBottomSupport", typeof(ISurface));
            }
            catch (SerializationException)
            {
                bottomSupport = null;
            }
            try
            {
                diagonalSupport = (ISurface)info.GetValue("TriangleDiagonalSupport", typeof(ISurface));
            }
            catch (SerializationException)
            {
                diagonalSupport = null;
            }
            try
            {
                leftSupport = (ISurface)info.GetValue("TriangleLeftSupport", typeof(ISurface));
            }
            catch (SerializationException)
            {
                leftSupport = null;
            }
            try
            {
                // A missing or out-of-range corner index is recomputed from the curves just read,
                // which is why the curves are read first.
                collapsedVertex = info.GetInt32("TriangleCollapsedVertex");
                if (collapsedVertex < 0 || collapsedVertex > 2)
                    collapsedVertex = SelectCollapsedVertex();
            }
            catch (SerializationException)
            {
                collapsedVertex = SelectCollapsedVertex();
            }
            try
            {
                // A missing flag selects the base-plus-correction path.
                useCollapsedHermite = info.GetBoolean("TriangleUseCollapsedHermite");
            }
            catch (SerializationException)
            {
                useCollapsedHermite = false;
            }
            // This constructor bypasses the main one, so the lock and caches must be created here
            // before anything evaluates the patch.
            InitializeTransientState();
            ResetSweepDefinition(bottom, left, false);
        }

        /// <summary>
        /// Repeats the transient reset and base-class setup once the serializer has finished this
        /// object; InitializeTransientState only empties caches that are rebuilt lazily, so
        /// repeating it loses nothing.
        /// </summary>
        [OnDeserialized]
        private void OnDeserialized(StreamingContext context)
        {
            InitializeTransientState();
            ResetSweepDefinition(bottom, left, false);
        }

        /// <summary>
        /// Runs the same reset from the deserialization callback, after the whole object graph has
        /// been restored.
        /// </summary>
        void System.Runtime.Serialization.IDeserializationCallback.OnDeserialization(object sender)
        {
            InitializeTransientState();
            ResetSweepDefinition(bottom, left, false);
        }

        /// <summary>
        /// Affine interpolation with no clamping: t = 0 gives first, t = 1 gives second, and t
        /// outside 0..1 extrapolates.
        /// </summary>
        private static GeoPoint Blend(GeoPoint first, GeoPoint second, double t)
        {
            return first + t * (second - first);
        }

        /// <summary>
        /// A NaN input stays NaN because Math.Min and Math.Max propagate it.
        /// </summary>
        private static double Clamp01(double value)
        {
            return Math.Max(0.0, Math.Min(1.0, value));
        }

        /// <summary>
        /// Returns how far the edge curve departs from the straight segment first→second at the
        /// position given by the weight ratio, scaled by the weight sum so it fades toward the
        /// opposite corner. Weights 0.5 and 0.25 sample the curve at 1/3 and scale the deviation by
        /// 0.75; weights summing to about zero give the null vector.
        /// </summary>
        private static GeoVector BoundaryCorrection(ICurve boundary, GeoPoint first, GeoPoint second, double firstWeight, double secondWeight)
        {
            double totalWeight = firstWeight + secondWeight;
            if (Math.Abs(totalWeight) <= 1e-14) return GeoVector.NullVector;
            // The ratio of the second weight to the sum is the position along the edge; clamping
            // keeps rounding from sampling past an end.
            double secondParameter = Clamp01(secondWeight / totalWeight);
            GeoPoint actual = boundary.PointAt(secondParameter);
            GeoPoint linear = Blend(first, second, secondParameter);
            return totalWeight * (actual - linear);
        }

        /// <summary>
        /// Evaluates a Coons-style blend of a square whose one side is shrunk onto the given
        /// corner: firstLocal runs from the opposite edge (0) to the corner (1), secondLocal runs
        /// along the opposite edge, and the two edges through the corner act as rails. The two
        /// lofts minus their bilinear overlap reproduce all three edges; for vertex 0, v = 0 yields
        /// bottom(u), u = 0 yields left(v), and w = 0 yields diagonal(b / (a + b)).
        /// </summary>
        private GeoPoint PointAtDuffyCandidate(int vertex, double u, double v)
        {
            GeoPoint bottomStart = bottom.StartPoint;
            GeoPoint bottomEnd = bottom.EndPoint;
            GeoPoint leftEnd = left.EndPoint;
            // Negative barycentric weights from finite-difference samples just outside the
            // triangle are clamped to zero.
            double w = Math.Max(0.0, 1.0 - u - v);
            double a = Math.Max(0.0, u);
            double b = Math.Max(0.0, v);
            GeoPoint corner;
            GeoPoint opposite;
            GeoPoint firstRail;
            GeoPoint secondRail;
            GeoPoint baseStart;
            GeoPoint baseEnd;
            double firstLocal;
            double secondLocal;
            if (vertex == 0)
            {
                firstLocal = Clamp01(w);
                double z0 = a + b;
                // At the collapsed corner the secondLocal ratio is undefined, so the corner point
                // is returned directly.
                if (z0 <= 1e-14) return bottomStart;
                secondLocal = Clamp01(b / z0);
                opposite = diagonal.PointAt(secondLocal);
                // Rails are read outward from the collapsed corner, so both reach it when
                // firstLocal is 1; vertices 1 and 2 use the same pattern with their own edges and
                // directions.
                firstRail = bottom.PointAt(1.0 - firstLocal);
                secondRail = left.PointAt(1.0 - firstLocal);
                baseStart = bottomEnd;
                baseEnd = leftEnd;
                corner = bottomStart;
            }
            else if (vertex == 1)
            {
                firstLocal = Clamp01(a);
                double z0 = w + b;
                if (z0 <= 1e-14) return bottomEnd;
                secondLocal = Clamp01(b / z0);
                opposite = left.PointAt(secondLocal);
                firstRail = bottom.PointAt(firstLocal);
                secondRail = diagonal.PointAt(1.0 - firstLocal);
                baseStart = bottomStart;
                baseEnd = leftEnd;
                corner = bottomEnd;
            }
            else
            {
                firstLocal = Clamp01(b);
                double z0 = w + a;
                if (z0 <= 1e-14) return leftEnd;
                secondLocal = Clamp01(a / z0);
                opposite = bottom.PointAt(secondLocal);
                firstRail = left.PointAt(firstLocal);
                secondRail = diagonal.PointAt(firstLocal);
                baseStart = bottomStart;
                baseEnd = bottomEnd;
                corner = leftEnd;
            }
            // interpolated is the bilinear surface through the two base corners and the collapsed
            // corner; it is subtracted once because both lofts already contain it.
            GeoPoint baseSide = Blend(baseStart, baseEnd, secondLocal);
            GeoPoint interpolated = Blend(baseSide, corner, firstLocal);
            GeoVector doubleVector = (1.0 - firstLocal) * (opposite - GeoPoint.Origin) +
                firstLocal * (corner - GeoPoint.Origin) +
                (1.0 - secondLocal) * (firstRail - GeoPoint.Origin) +
                secondLocal * (secondRail - GeoPoint.Origin) -
                (interpolated - GeoPoint.Origin);
            return GeoPoint.Origin + doubleVector;
        }

        /// <summary>
        /// Scores each corner as collapse point by sampling the Duffy candidate on an interior grid
        /// of step 1/12 with i + j ≤ 11 and returns the highest-scoring corner, keeping the earlier
        /// one on a tie. The score is the smallest dot product between unit normals of neighbouring
        /// samples (1 for a flat, consistently oriented sheet, negative where it folds) plus up to
        /// 0.05 for the smallest normal length relative to the squared longest edge.
        /// </summary>
        private int SelectCollapsedVertex()
        {
            // If no candidate has a regular sample, every score stays −∞ and corner 2 is returned.
            int best = 2;
            double bestScore = double.NegativeInfinity;
            for (int vertex = 0; vertex < 3; ++vertex)
            {
                GeoVector[,] normals = new GeoVector[12, 12];
                double minimumOrientation = 1.0;
                double minimumQuadrilateral = double.MaxValue;
                int regularCount = 0;
                for (int j = 1; j < 11; ++j)
                {
                    double v = j / 12.0;
                    for (int i = 1; i < 12 - j; ++i)
                    {
                        double u = i / 12.0;
                        // Central differences of step 1e-5; the grid keeps at least 1/12 from
                        // every edge, so all samples lie inside the triangle.
                        GeoVector du = (PointAtDuffyCandidate(vertex, u + 1e-5, v) -
                            PointAtDuffyCandidate(vertex, u - 1e-5, v)) / 2e-5;
                        GeoVector dv = (PointAtDuffyCandidate(vertex, u, v + 1e-5) -
                            PointAtDuffyCandidate(vertex, u, v - 1e-5)) / 2e-5;
                        GeoVector normal = du ^ dv;
                        // The raw cross-product length is the area element, recorded before
                        // normalizing so a nearly degenerate map lowers the score.
                        minimumQuadrilateral = Math.Min(minimumQuadrilateral, normal.Length);
                        normal.NormIfNotNull();
                        normals[i, j] = normal;
                        if (!normal.IsNullVector())
                        {
                            ++regularCount;
                            // Only neighbours already visited in this sweep, at i − 1 and j − 1,
                            // are compared, and null normals are skipped.
                            if (i > 1 && !normals[i - 1, j].IsNullVector())
                                minimumOrientation = Math.Min(minimumOrientation, normal * normals[i - 1, j]);
                            if (j > 1 && !normals[i, j - 1].IsNullVector())
                                minimumOrientation = Math.Min(minimumOrientation, normal * normals[i, j - 1]);
                        }
                    }
                }
                // Edge lengths below 1 are raised to 1. With a longest edge of 4 the scale is 16,
                // so a smallest area element of 8 adds 0.05 · 0.5 = 0.025.
                double scale = Math.Max(Math.Max(bottom.Length, diagonal.Length), Math.Max(left.Length, 1.0));
                double normalizedArea = minimumQuadrilateral / (scale * scale);
                double score = regularCount > 0 ? minimumOrientation + Math.Min(normalizedArea, 1.0) * 0.05 : double.NegativeInfinity;
                if (score > bestScore)
                {
                    bestScore = score;
                    best = vertex;
                }
            }
            return best;
        }

        /// <summary>
        /// Evaluates a cubic Bézier from start to end whose first inner control lies 0.34 chord
        /// lengths along startDirection and whose last inner control lies 0.30 chord lengths back
        /// from end along the chord with its commonNormal part removed. The parameter is clamped to
        /// 0..1, and coincident ends return start.
        /// </summary>
        private static GeoPoint CubicConnector(GeoPoint start, GeoVector startDirection, GeoPoint end,
            GeoVector commonNormal, double parameter)
        {
            double t = Clamp01(parameter);
            double chord = start | end;
            if (chord <= 1e-14) return start;
            GeoVector tangent = startDirection;
            // A null start direction falls back to the chord, and a direction pointing away from
            // end is flipped so the curve leaves toward end.
            if (tangent.IsNullVector()) tangent = end - start;
            tangent.NormIfNotNull();
            if (tangent * (end - start) < 0.0) tangent = -tangent;
            GeoVector endTangent = end - start;
            if (!commonNormal.IsNullVector())
            {
                GeoVector normal = commonNormal.Normalized;
                // Removing the normal component keeps the arrival tangent perpendicular to
                // commonNormal; if nothing remains, the plain chord is used.
                endTangent -= (endTangent * normal) * normal;
            }
            if (endTangent.IsNullVector()) endTangent = end - start;
            endTangent.NormIfNotNull();
            GeoPoint p1 = start + chord * 0.34 * tangent;
            GeoPoint p2 = end - chord * 0.30 * endTangent;
            double s = 1.0 - t;
            GeoVector value = s * s * s * (start - GeoPoint.Origin) +
                3.0 * s * s * t * (p1 - GeoPoint.Origin) +
                3.0 * s * t * t * (p2 - GeoPoint.Origin) +
                t * t * t * (end - GeoPoint.Origin);
            return GeoPoint.Origin + value;
        }

        /// <summary>
        /// Solves s·(1/2 − t/6) = secondWeight and t·(1/2 − s/6) = thirdWeight with up to 8 clamped
        /// Newton steps. This is the bilinear map of the unit square onto the quadrilateral with
        /// corners at the fan corner (0,0), the adjacent edge midpoints (1/2,0) and (0,1/2), and
        /// the centroid (1/3,1/3). Weights 1/3 and 1/3 give s = t = 1; weights 1/2 and 0 give s =
        /// 1, t = 0.
        /// </summary>
        private static void InvertFanQuadrilateral(double secondWeight, double thirdWeight,
            out double s, out double t)
        {
            // Twice the weights is already exact on the sides t = 0 and s = 0, where the map
            // reduces to halving.
            s = Clamp01(2.0 * secondWeight);
            t = Clamp01(2.0 * thirdWeight);
            for (int iteration = 0; iteration < 8; ++iteration)
            {
                double function0 = s * (0.5 - t / 6.0) - secondWeight;
                double function1 = t * (0.5 - s / 6.0) - thirdWeight;
                double j00 = 0.5 - t / 6.0;
                double j01 = -s / 6.0;
                double j10 = -t / 6.0;
                double j11 = 0.5 - s / 6.0;
                double determinant = j00 * j11 - j01 * j10;
                // A vanishing Jacobian stops the iteration with the current clamped estimate.
                if (Math.Abs(determinant) <= 1e-18) break;
                double ds = (function0 * j11 - function1 * j01) / determinant;
                double dt = (j00 * function1 - j10 * function0) / determinant;
                s = Clamp01(s - ds);
                t = Clamp01(t - dt);
                if (Math.Abs(ds) + Math.Abs(dt) <= 1e-13) break;
            }
        }

        /// <summary>
        /// Splits the triangle into three quadrilaterals, one per corner, each bounded by half of
        /// two edges and by two connector curves from those edge midpoints to center, and evaluates
        /// a Coons patch on the one containing (u, v). The largest barycentric weight picks the
        /// corner, ties going to corner 0 and then corner 1, and InvertFanQuadrilateral turns the
        /// other two weights into local (s, t).
        /// </summary>
        private GeoPoint EvaluateFanPatch(double u, double v, GeoPoint center, GeoPoint[] midpoints,
            GeoVector[] startDirections, GeoVector commonNormal)
        {
            double w = Math.Max(0.0, 1.0 - u - v);
            double a = Math.Max(0.0, u);
            double b = Math.Max(0.0, v);
            int region;
            double secondWeight, thirdWeight;
            // Each region takes the next two weights in the cyclic order w → a → b, so s runs
            // along the edge leaving the corner in that edge's own direction of travel around the
            // triangle.
            if (w >= a && w >= b)
            {
                region = 0;
                secondWeight = a;
                thirdWeight = b;
            }
            else if (a >= b)
            {
                region = 1;
                secondWeight = b;
                thirdWeight = w;
            }
            else
            {
                region = 2;
                secondWeight = w;
                thirdWeight = a;
            }
            double s, t;
            InvertFanQuadrilateral(secondWeight, thirdWeight, out s, out t);
            GeoPoint boundaryCurve, radialStart;
            GeoPoint insideBoundary;
            GeoPoint outsideBoundary, outsideMidpoint, insideMidpoint;
            if (region == 0)
            {
                // For corner 0 the s-side is the first half of bottom and the t-side the first
                // half of left; the inner sides are the connectors from the bottom and left
                // midpoints toward center.
                boundaryCurve = bottom.PointAt(0.5 * s);
                radialStart = CubicConnector(midpoints[0], startDirections[0], center, commonNormal, t);
                insideBoundary = CubicConnector(midpoints[2], startDirections[2], center, commonNormal, s);
                outsideBoundary = left.PointAt(0.5 * t);
                outsideMidpoint = bottom.StartPoint;
                insideMidpoint = midpoints[0];
                // midpoints is rebound to this corner's two adjacent midpoints, so midpoints[1]
                // below is the t-side midpoint, not the diagonal's.
                midpoints = new GeoPoint[] { midpoints[0], midpoints[2] };
            }
            else if (region == 1)
            {
                boundaryCurve = diagonal.PointAt(0.5 * s);
                radialStart = CubicConnector(midpoints[1], startDirections[1], center, commonNormal, t);
                insideBoundary = CubicConnector(midpoints[0], startDirections[0], center, commonNormal, s);
                outsideBoundary = bottom.PointAt(1.0 - 0.5 * t);
                outsideMidpoint = bottom.EndPoint;
                insideMidpoint = midpoints[1];
                midpoints = new GeoPoint[] { midpoints[1], midpoints[0] };
            }
            else
            {
                boundaryCurve = left.PointAt(1.0 - 0.5 * s);
                radialStart = CubicConnector(midpoints[2], startDirections[2], center, commonNormal, t);
                insideBoundary = CubicConnector(midpoints[1], startDirections[1], center, commonNormal, s);
                outsideBoundary = diagonal.PointAt(1.0 - 0.5 * t);
                outsideMidpoint = left.EndPoint;
                insideMidpoint = midpoints[2];
                midpoints = new GeoPoint[] { midpoints[2], midpoints[1] };
            }
            // Bilinear interpolation of the quad corners (fan corner, s-side midpoint, t-side
            // midpoint, center), subtracted once from the two lofts as in a Coons patch.
            GeoPoint corner = Blend(Blend(outsideMidpoint, insideMidpoint, s), Blend(midpoints[1], center, s), t);
            GeoVector doubleVector = (1.0 - t) * (boundaryCurve - GeoPoint.Origin) +
                t * (insideBoundary - GeoPoint.Origin) +
                (1.0 - s) * (outsideBoundary - GeoPoint.Origin) +
                s * (radialStart - GeoPoint.Origin) -
                (corner - GeoPoint.Origin);
            return GeoPoint.Origin + doubleVector;
        }

        /// <summary>
        /// Rates a candidate center by sampling the fan patch on a grid of step 1/11 with i + j ≤
        /// 10. The score is the lower of the smallest dot product with referenceNormal and the
        /// smallest dot product between neighbouring normals, minus 0.01 per scale length of
        /// distance from referenceCenter, so of two equally regular centers the nearer one wins.
        /// </summary>
        private double ScoreFanCenter(GeoPoint center, GeoPoint[] midpoints, GeoVector[] startDirections,
            GeoVector referenceNormal, GeoPoint referenceCenter, double scale)
        {
            GeoVector[,] normals = new GeoVector[11, 11];
            double minimumReferenceNormal = 1.0;
            double minimumAdjacentOrientation = 1.0;
            int regularSampleCount = 0;
            for (int j = 1; j < 10; ++j)
            {
                double t = j / 11.0;
                for (int i = 1; i < 11 - j; ++i)
                {
                    double s = i / 11.0;
                    // Differences of step 2e-5 are taken over the whole triangle, not per fan
                    // region.
                    GeoVector ds = (EvaluateFanPatch(s + 2e-5, t, center, midpoints, startDirections, referenceNormal) -
                        EvaluateFanPatch(s - 2e-5, t, center, midpoints, startDirections, referenceNormal)) / 4e-5;
                    GeoVector dt = (EvaluateFanPatch(s, t + 2e-5, center, midpoints, startDirections, referenceNormal) -
                        EvaluateFanPatch(s, t - 2e-5, center, midpoints, startDirections, referenceNormal)) / 4e-5;
                    GeoVector normal = ds ^ dt;
                    normal.NormIfNotNull();
                    normals[i, j] = normal;
                    // A single degenerate sample disqualifies the center.
                    if (normal.IsNullVector()) return double.NegativeInfinity;
                    ++regularSampleCount;
                    minimumReferenceNormal = Math.Min(minimumReferenceNormal, normal * referenceNormal);
                    if (i > 1 && !normals[i - 1, j].IsNullVector())
                        minimumAdjacentOrientation = Math.Min(minimumAdjacentOrientation, normal * normals[i - 1, j]);
                    if (j > 1 && !normals[i, j - 1].IsNullVector())
                        minimumAdjacentOrientation = Math.Min(minimumAdjacentOrientation, normal * normals[i, j - 1]);
                }
            }
            if (regularSampleCount == 0) return double.NegativeInfinity;
            double displacementPenalty = (center | referenceCenter) / Math.Max(scale, 1e-12) * 0.01;
            return Math.Min(minimumReferenceNormal, minimumAdjacentOrientation) - displacementPenalty;
        }

        /// <summary>
        /// Builds the fan data once under double-checked locking: edge midpoints, inward start
        /// directions from the Duffy candidate turned into the supports' tangent planes, a normal
        /// at the Duffy centroid, and a center picked by ScoreFanCenter. Two starting centers are
        /// compared, then a 27-point pattern search over five shrinking rounds refines the winner.
        /// </summary>
        private void EnsureFanPatch()
        {
            if (fanMidpoints != null && fanStartDirections != null) return;
            if (tangentCorrectionSync == null) InitializeTransientState();
            lock (tangentCorrectionSync)
            {
                if (fanMidpoints != null && fanStartDirections != null) return;
                GeoPoint[] midpoints = new GeoPoint[]
                {
                    bottom.PointAt(0.5),
                    diagonal.PointAt(0.5),
                    left.PointAt(0.5)
                };
                // Forward differences of step 1e-5 from each edge midpoint inward; the Duffy
                // candidate reproduces the edges, so its edge point equals the midpoint. The
                // diagonal sample moves both coordinates by 5e-6, a step of 1e-5 in u + v.
                GeoVector bottomAxisDirection = (PointAtDuffyCandidate(collapsedVertex, 0.5, 1e-5) - midpoints[0]) / 1e-5;
                GeoVector diagonalAxisDirection = (PointAtDuffyCandidate(collapsedVertex, 0.499995, 0.499995) - midpoints[1]) / 1e-5;
                GeoVector leftAxisDirection = (PointAtDuffyCandidate(collapsedVertex, 1e-5, 0.5) - midpoints[2]) / 1e-5;
                GeoVector[] startDirections = new GeoVector[]
                {
                    TangentConstrainedDirection(bottomSupport, bottom, 0.5, bottomAxisDirection),
                    TangentConstrainedDirection(diagonalSupport, diagonal, 0.5, diagonalAxisDirection),
                    TangentConstrainedDirection(leftSupport, left, 0.5, leftAxisDirection)
                };
                GeoPoint collapsedCenter = PointAtDuffyCandidate(collapsedVertex,
                    1.0 / 3.0, 1.0 / 3.0);
                GeoVector du = (PointAtDuffyCandidate(collapsedVertex, 1.0 / 3.0 + 1e-5, 1.0 / 3.0) -
                    PointAtDuffyCandidate(collapsedVertex, 1.0 / 3.0 - 1e-5, 1.0 / 3.0)) / 2e-5;
                GeoVector dv = (PointAtDuffyCandidate(collapsedVertex, 1.0 / 3.0, 1.0 / 3.0 + 1e-5) -
                    PointAtDuffyCandidate(collapsedVertex, 1.0 / 3.0, 1.0 / 3.0 - 1e-5)) / 2e-5;
                GeoVector normal = du ^ dv;
                // When the Duffy map is degenerate at its centroid, the normal falls back to the
                // bottom tangent crossed with the bottom start direction.
                if (normal.IsNullVector())
                    normal = BoundaryTangent(bottom, 0.5) ^ startDirections[0];
                normal.NormIfNotNull();
                GeoVector offsetSum = GeoVector.NullVector;
                for (int index = 0; index < 3; ++index)
                {
                    GeoVector direction = startDirections[index];
                    if (!direction.IsNullVector()) direction.NormIfNotNull();
                    // Each midpoint is pushed along its unit start direction by three quarters of
                    // its distance to the Duffy centroid, and the pushed points are averaged; a
                    // midpoint 2 units from the centroid moves 1.5 units.
                    double offset = (midpoints[index] | collapsedCenter) * 0.75;
                    offsetSum += midpoints[index] + offset * direction - GeoPoint.Origin;
                }
                GeoPoint referenceCenter = GeoPoint.Origin + offsetSum / 3.0;
                // The longest edge, floored at 1e-6, makes the distance penalty in ScoreFanCenter
                // independent of model size.
                double scale = Math.Max(Math.Max(bottom.Length, diagonal.Length), Math.Max(left.Length, 1e-6));
                // The search frame is the line from the bottom midpoint to the diagonal midpoint,
                // its perpendicular in the tangent plane, and the normal.
                GeoVector referenceAxis = midpoints[1] - midpoints[0];
                if (referenceAxis.IsNullVector()) referenceAxis = bottom.EndPoint - bottom.StartPoint;
                referenceAxis.NormIfNotNull();
                GeoVector referencePerpendicular = normal ^ referenceAxis;
                referencePerpendicular.NormIfNotNull();
                GeoPoint bestCenter = collapsedCenter;
                double bestScore = ScoreFanCenter(bestCenter, midpoints, startDirections, normal, collapsedCenter, scale);
                double candidateScore = ScoreFanCenter(referenceCenter, midpoints, startDirections, normal, collapsedCenter, scale);
                if (candidateScore > bestScore)
                {
                    bestCenter = referenceCenter;
                    bestScore = candidateScore;
                }
                double step = scale * 0.18;
                for (int iteration = 0; iteration < 5; ++iteration)
                {
                    GeoPoint localBest = bestCenter;
                    // Candidates are offset from localBest, the center at the start of the round,
                    // by −1, 0 or +1 steps along each frame axis; a gain found mid-round moves the
                    // stencil only in the next round.
                    for (int a = -1; a <= 1; ++a)
                    {
                        for (int b = -1; b <= 1; ++b)
                        {
                            for (int c = -1; c <= 1; ++c)
                            {
                                GeoPoint candidate = localBest + a * step * referenceAxis +
                                    b * step * referencePerpendicular + c * step * normal;
                                double score = ScoreFanCenter(candidate, midpoints, startDirections, normal, collapsedCenter, scale);
                                if (score > bestScore)
                                {
                                    bestCenter = candidate;
                                    bestScore = score;
                                }
                            }
                        }
                    }
                    // The step starts at 0.18·scale and shrinks by 0.45 per round, so the fifth
                    // round steps about 0.0074·scale.
                    step *= 0.45;
                }
                // Fields are assigned only after the search; fanMidpoints and fanStartDirections,
                // which the early return tests, come after fanCenter and fanNormal.
                fanCenter = bestCenter;
                fanNormal = normal;
                fanMidpoints = midpoints;
                fanStartDirections = startDirections;
            }
        }

        /// <summary>
        /// Computes n choose k by the multiplicative formula after replacing k with min(k, n − k);
        /// out-of-range k gives 0. For n = 12, k = 2: 11/1 = 11, then 11·12/2 = 66.
        /// </summary>
        private static double Binomial(int n, int k)
        {
            if (k < 0 || k > n) return 0.0;
            k = Math.Min(k, n - k);
            double result = 1.0;
            for (int i = 1; i <= k; ++i)
                result *= (n - k + i) / (double)i;
            return result;
        }

        /// <summary>
        /// The parameter is clamped to 0..1, and at t = 0 or 1 only the first or last basis
        /// function is 1, returned directly.
        /// </summary>
        private static double Bernstein(int degree, int index, double t)
        {
            if (index < 0 || index > degree) return 0.0;
            t = Clamp01(t);
            if (t <= 0.0) return index == 0 ? 1.0 : 0.0;
            if (t >= 1.0) return index == degree ? 1.0 : 0.0;
            return Binomial(degree, index) * Math.Pow(t, index) * Math.Pow(1.0 - t, degree - index);
        }

        /// <summary>
        /// Fits a Bézier of the given degree to a curve by interpolation: samples at n + 1 uniform
        /// parameters, builds the Bernstein collocation matrix and solves it with Math.NET once per
        /// coordinate. For degree 12 this is a 13×13 solve at t = 0, 1/12, …, 1. The end controls
        /// are then set to the curve's StartPoint and EndPoint so the net meets the corners
        /// exactly.
        /// </summary>
        private static GeoPoint[] InterpolateBezierBoundary(ICurve boundary, int degree)
        {
            double[,] values = new double[degree + 1, degree + 1];
            double[] x = new double[degree + 1];
            double[] y = new double[degree + 1];
            double[] z = new double[degree + 1];
            for (int i = 0; i <= degree; ++i)
            {
                double t = i / (double)degree;
                GeoPoint point = boundary.PointAt(t);
                x[i] = point.x;
                y[i] = point.y;
                z[i] = point.z;
                for (int j = 0; j <= degree; ++j)
                    values[i, j] = Bernstein(degree, j, t);
            }
            MathNet.Numerics.LinearAlgebra.Matrix<double> matrix = MathNet.Numerics.LinearAlgebra.Double.DenseMatrix.OfArray(values);
            MathNet.Numerics.LinearAlgebra.Vector<double> solvedX = matrix.Solve(new MathNet.Numerics.LinearAlgebra.Double.DenseVector(x));
            MathNet.Numerics.LinearAlgebra.Vector<double> solvedY = matrix.Solve(new MathNet.Numerics.LinearAlgebra.Double.DenseVector(y));
            MathNet.Numerics.LinearAlgebra.Vector<double> solvedZ = matrix.Solve(new MathNet.Numerics.LinearAlgebra.Double.DenseVector(z));
            GeoPoint[] controls = new GeoPoint[degree + 1];
            for (int i = 0; i <= degree; ++i)
                controls[i] = new GeoPoint(solvedX[i], solvedY[i], solvedZ[i]);
            controls[0] = boundary.StartPoint;
            controls[degree] = boundary.EndPoint;
            return controls;
        }

        /// <summary>
        /// Builds the degree-12 triangular net under double-checked locking: edge rows come from
        /// the fitted edge controls, and interior controls start on the flat corner triangle and
        /// are relaxed toward the average of their six neighbours until the largest move is at most
        /// scale·1e-13 or 4000 sweeps have run.
        /// </summary>
        private void EnsureSmoothBaseControls()
        {
            if (smoothBaseControls != null) return;
            if (tangentCorrectionSync == null) InitializeTransientState();
            lock (tangentCorrectionSync)
            {
                if (smoothBaseControls != null) return;
                const int degree = SmoothBaseDegree;
                GeoPoint[,] controls = new GeoPoint[degree + 1, degree + 1];
                GeoPoint[] bottomControls = InterpolateBezierBoundary(bottom, degree);
                GeoPoint[] diagonalControls = InterpolateBezierBoundary(diagonal, degree);
                GeoPoint[] leftControls = InterpolateBezierBoundary(left, degree);
                // Corner entries are written by two edges; the later writes decide, so left sets
                // [0,0] and the diagonal sets [12,0] and [0,12].
                for (int i = 0; i <= degree; ++i) controls[i, 0] = bottomControls[i];
                for (int j = 0; j <= degree; ++j) controls[0, j] = leftControls[j];
                // Diagonal control j sits at [12 − j, j], so j = 0 is at the bottom's end and j =
                // 12 at the left's end, matching the diagonal's direction.
                for (int j = 0; j <= degree; ++j) controls[degree - j, j] = diagonalControls[j];
                GeoPoint corner0 = bottom.StartPoint;
                GeoPoint corner1 = bottom.EndPoint;
                GeoPoint corner2 = left.EndPoint;
                for (int i = 1; i < degree; ++i)
                {
                    for (int j = 1; i + j < degree; ++j)
                    {
                        double u = i / (double)degree;
                        double v = j / (double)degree;
                        double w = 1.0 - u - v;
                        // Starting guess by barycentric interpolation of the corners; [4,4] gets
                        // weight 4/12 on each.
                        controls[i, j] = GeoPoint.Origin + w * (corner0 - GeoPoint.Origin) +
                            u * (corner1 - GeoPoint.Origin) + v * (corner2 - GeoPoint.Origin);
                    }
                }
                double scale = Math.Max(Math.Max(bottom.Length, diagonal.Length), Math.Max(left.Length, 1.0));
                const double tolerance = 1e-13;
                for (int iteration = 0; iteration < 4000; ++iteration)
                {
                    double maxDelta = 0.0;
                    for (int i = 1; i < degree; ++i)
                    {
                        for (int j = 1; i + j < degree; ++j)
                        {
                            // The six neighbours in the triangular net. Updating in place uses
                            // values already changed in this sweep, as in Gauss–Seidel.
                            GeoVector sum = (controls[i - 1, j] - GeoPoint.Origin) +
                                (controls[i + 1, j] - GeoPoint.Origin) +
                                (controls[i, j - 1] - GeoPoint.Origin) +
                                (controls[i, j + 1] - GeoPoint.Origin) +
                                (controls[i - 1, j + 1] - GeoPoint.Origin) +
                                (controls[i + 1, j - 1] - GeoPoint.Origin);
                            GeoPoint value = GeoPoint.Origin + sum / 6.0;
                            maxDelta = Math.Max(maxDelta, controls[i, j] | value);
                            controls[i, j] = value;
                        }
                    }
                    if (maxDelta <= scale * tolerance) break;
                }
                // The net is assigned only after relaxation, so the fast-path test never sees a
                // partial net.
                smoothBaseControls = controls;
                smoothBottomControls = bottomControls;
                smoothDiagonalControls = diagonalControls;
                smoothLeftControls = leftControls;
            }
        }

        /// <summary>
        /// Evaluates the cached net in barycentric form: control [i, j] gets 12!/(i! j!
        /// k!)·u^i·v^j·w^k with k = 12 − i − j, the two binomials giving the multinomial factor.
        /// Weights are clamped to be non-negative, and at a corner only one term survives because
        /// Math.Pow(0, 0) is 1.
        /// </summary>
        private GeoPoint EvaluateSmoothBase(double u, double v)
        {
            EnsureSmoothBaseControls();
            const int degree = SmoothBaseDegree;
            double w = Math.Max(0.0, 1.0 - u - v);
            double a = Math.Max(0.0, u);
            double b = Math.Max(0.0, v);
            GeoVector value = GeoVector.NullVector;
            for (int i = 0; i <= degree; ++i)
            {
                for (int j = 0; i + j <= degree; ++j)
                {
                    int k = degree - i - j;
                    double weight = Binomial(degree, i) * Binomial(degree - i, j) *
                        Math.Pow(a, i) * Math.Pow(b, j) * Math.Pow(w, k);
                    if (weight != 0.0) value += weight * (smoothBaseControls[i, j] - GeoPoint.Origin);
                }
            }
            return GeoPoint.Origin + value;
        }

        /// <summary>
        /// Sums the Bernstein terms; the degree follows from the array length.
        /// </summary>
        private static GeoPoint EvaluateBezierBoundary(GeoPoint[] controls, double t)
        {
            GeoVector value = GeoVector.NullVector;
            int degree = controls.Length - 1;
            for (int i = 0; i <= degree; ++i)
                value += Bernstein(degree, i, t) * (controls[i] - GeoPoint.Origin);
            return GeoPoint.Origin + value;
        }

        /// <summary>
        /// Side-vertex style base: the flat triangle through the corners plus each edge's departure
        /// from its chord, sampled at the point's relative position along that edge and scaled by
        /// the weight of the edge's two corners. When the curves meet at the corners, only the own
        /// edge's correction survives on an edge, so the curve is reproduced; at the centroid each
        /// correction is sampled at mid-edge with factor 2/3.
        /// </summary>
        private GeoPoint PointAtTriangleBase(double u, double v)
        {
            double w = Math.Max(0.0, 1.0 - u - v);
            double a = Math.Max(0.0, u);
            double b = Math.Max(0.0, v);
            GeoPoint p0 = bottom.StartPoint;
            GeoPoint p1 = bottom.EndPoint;
            GeoPoint p2 = left.EndPoint;
            GeoPoint linear = GeoPoint.Origin + w * (p0 - GeoPoint.Origin) + a * (p1 - GeoPoint.Origin) + b * (p2 - GeoPoint.Origin);
            GeoVector correction = BoundaryCorrection(bottom, p0, p1, w, a) +
                BoundaryCorrection(diagonal, p1, p2, a, b) +
                BoundaryCorrection(left, p0, p2, w, b);
            return linear + correction;
        }

        private static double Square(double value)
        {
            return value * value;
        }

        private static double SixthPower(double value)
        {
            double square = value * value;
            return square * square * square;
        }

        /// <summary>
        /// Cubic smoothstep 3x² − 2x³ on the clamped input, with zero slope at 0 and 1.
        /// </summary>
        private static double SmoothStep01(double value)
        {
            value = Clamp01(value);
            return value * value * (3.0 - 2.0 * value);
        }

        /// <summary>
        /// Fades an edge correction near both ends: 0 at t = 0 and 1, 1 on [0.18, 0.82], and 0.5 at
        /// t = 0.09, so each correction is zero at the corners its edge shares with the others.
        /// </summary>
        private static double CompatibleCornerWeight(double parameter)
        {
            const double halfWidth = 0.18;
            return SmoothStep01(parameter / halfWidth) *
                SmoothStep01((1.0 - parameter) / halfWidth);
        }

        /// <summary>
        /// Uses the curve's DirectionAt and falls back to an unscaled central difference of step
        /// 1e-5, narrowed at the ends; callers here normalize the result or use only its direction.
        /// </summary>
        private static GeoVector BoundaryTangent(ICurve boundary, double t)
        {
            const double delta = 1e-5;
            GeoVector tangent = boundary.DirectionAt(Clamp01(t));
            if (!tangent.IsNullVector()) return tangent;
            double lower = Math.Max(0.0, t - delta);
            double upper = Math.Min(1.0, t + delta);
            if (upper <= lower) return GeoVector.NullVector;
            return boundary.PointAt(upper) - boundary.PointAt(lower);
        }

        /// <summary>
        /// Keeps the part of originalDirection along the boundary tangent and replaces the rest by
        /// a vector of equal length perpendicular to the boundary inside the support's tangent
        /// plane, on the same side. Example: originalDirection (1,0,1), tangent along x, support
        /// normal z: tangential part 1, remainder (0,0,1) of length 1, constrained direction z × x
        /// = y, result (1,1,0).
        /// </summary>
        private static GeoVector TangentConstrainedDirection(ISurface support, ICurve boundary,
            double t, GeoVector originalDirection)
        {
            // With no support or nothing to turn, the input comes back unchanged; the same happens
            // on any degenerate step or any exception from the support.
            if (support == null || originalDirection.IsNullVector()) return originalDirection;
            GeoVector tangent = BoundaryTangent(boundary, t);
            if (tangent.IsNullVector()) return originalDirection;
            try
            {
                GeoPoint point = boundary.PointAt(Clamp01(t));
                GeoPoint2D uv = support.PositionOf(point);
                GeoVector normal = support.GetNormal(uv);
                if (normal.IsNullVector()) return originalDirection;
                tangent = tangent.Normalized;
                normal = normal.Normalized;
                // Direction perpendicular to the boundary that stays inside the support
                // surface; the tangential component of the original direction is kept.
                GeoVector constrained = normal ^ tangent;
                if (constrained.IsNullVector()) return originalDirection;
                constrained = constrained.Normalized;
                if (constrained * originalDirection < 0.0) constrained = -constrained;
                double tangentialLength = originalDirection * tangent;
                GeoVector component = originalDirection - tangentialLength * tangent;
                double componentLength = component.Length;
                // If originalDirection lies along the boundary, its full length is used for the
                // new perpendicular part.
                if (componentLength <= 1e-14)
                    componentLength = originalDirection.Length;
                return tangentialLength * tangent + componentLength * constrained;
            }
            catch
            {
                return originalDirection;
            }
        }

        /// <summary>
        /// Returns the change that would turn originalDirection's cross-boundary part toward the
        /// adjacent boundary's tangent with the current tangent projected out, keeping the
        /// tangential part and the cross part's length. reverseAdjacent flips the adjacent tangent
        /// first; degenerate tangents or missing input give the null vector.
        /// </summary>
        private static GeoVector CornerCompatibleCorrection(ICurve currentBoundary,
            double currentParameter, ICurve adjacentBoundary, double adjacentParameter,
            bool reverseAdjacent, GeoVector originalDirection)
        {
            if (currentBoundary == null || adjacentBoundary == null || originalDirection.IsNullVector())
                return GeoVector.NullVector;
            GeoVector currentTangent = BoundaryTangent(currentBoundary, currentParameter);
            GeoVector adjacentTangent = BoundaryTangent(adjacentBoundary, adjacentParameter);
            if (currentTangent.IsNullVector() || adjacentTangent.IsNullVector()) return GeoVector.NullVector;
            if (reverseAdjacent) adjacentTangent = -adjacentTangent;
            currentTangent = currentTangent.Normalized;
            GeoVector constrained = adjacentTangent - adjacentTangent * currentTangent * currentTangent;
            if (constrained.IsNullVector()) return GeoVector.NullVector;
            constrained = constrained.Normalized;
            double tangentialLength = originalDirection * currentTangent;
            GeoVector component = originalDirection - tangentialLength * currentTangent;
            double componentLength = component.Length;
            if (componentLength <= 1e-14) componentLength = originalDirection.Length;
            GeoVector constrainedDirection = tangentialLength * currentTangent + componentLength * constrained;
            return constrainedDirection - originalDirection;
        }

        /// <summary>
        /// Forward difference of the base across the bottom edge at u = t. u is capped at 0.9999 so
        /// the sample (u, h) stays within u + v ≤ 1, and h is at most a quarter of the room 1 − u;
        /// t = 1 samples at u = 0.9999 with h = 1e-5.
        /// </summary>
        private GeoVector BottomBaseInwardDirection(double t)
        {
            double u = Math.Min(Clamp01(t), 0.9999);
            double w = Math.Max(0.0, 1.0 - u);
            double h = Math.Min(1e-5, w * 0.25);
            if (h <= 1e-12) return GeoVector.NullVector;
            return (PointAtTriangleBase(u, h) - PointAtTriangleBase(u, 0.0)) / h;
        }

        /// <summary>
        /// The bottom version with u and v swapped, differencing across u = 0.
        /// </summary>
        private GeoVector LeftBaseInwardDirection(double t)
        {
            double v = Math.Min(Clamp01(t), 0.9999);
            double w = Math.Max(0.0, 1.0 - v);
            double h = Math.Min(1e-5, w * 0.25);
            if (h <= 1e-12) return GeoVector.NullVector;
            return (PointAtTriangleBase(h, v) - PointAtTriangleBase(0.0, v)) / h;
        }

        /// <summary>
        /// Moves from the diagonal point (1 − t, t) toward corner 0 by scaling both coordinates by
        /// 0.99999, a step of 1e-5 in u + v, and divides by that step, so the result points into
        /// the triangle.
        /// </summary>
        private GeoVector DiagonalBaseInwardDirection(double t)
        {
            t = Clamp01(t);
            double u = 1.0 - t;
            double v = t;
            GeoPoint point = PointAtTriangleBase(u, v);
            GeoPoint second = PointAtTriangleBase(0.99999 * u, 0.99999 * v);
            return (second - point) / 1e-5;
        }

        /// <summary>
        /// Difference between the support-constrained and the plain inward direction at t; zero
        /// when the edge has no support, since TangentConstrainedDirection then returns its input.
        /// The left and diagonal versions follow the same pattern.
        /// </summary>
        private GeoVector ComputeBottomTangentCorrection(double t)
        {
            GeoVector original = BottomBaseInwardDirection(t);
            if (original.IsNullVector()) return GeoVector.NullVector;
            GeoVector corrected = TangentConstrainedDirection(bottomSupport, bottom, t, original);
            return corrected - original;
        }

        private GeoVector ComputeLeftTangentCorrection(double t)
        {
            GeoVector original = LeftBaseInwardDirection(t);
            if (original.IsNullVector()) return GeoVector.NullVector;
            GeoVector corrected = TangentConstrainedDirection(leftSupport, left, t, original);
            return corrected - original;
        }

        /// <summary>
        /// Uses the diagonal's own parameter t, running from the bottom's end to the left's end.
        /// </summary>
        private GeoVector ComputeDiagonalTangentCorrection(double t)
        {
            GeoVector original = DiagonalBaseInwardDirection(t);
            if (original.IsNullVector()) return GeoVector.NullVector;
            GeoVector corrected = TangentConstrainedDirection(diagonalSupport, diagonal, t, original);
            return corrected - original;
        }

        /// <summary>
        /// Fills all three 129-entry tables under double-checked locking; each sample costs two
        /// base evaluations per edge plus a support projection, so the tables are built once and
        /// interpolated afterwards.
        /// </summary>
        private void EnsureTangentCorrections()
        {
            if (bottomTangentCorrections != null && diagonalTangentCorrections != null &&
                leftTangentCorrections != null) return;
            if (tangentCorrectionSync == null) InitializeTransientState();
            lock (tangentCorrectionSync)
            {
                if (bottomTangentCorrections != null && diagonalTangentCorrections != null &&
                    leftTangentCorrections != null) return;
                GeoVector[] bottomCorrections = new GeoVector[TangentCorrectionSampleCount];
                GeoVector[] diagonalCorrections = new GeoVector[TangentCorrectionSampleCount];
                GeoVector[] leftCorrections = new GeoVector[TangentCorrectionSampleCount];
                for (int i = 0; i < TangentCorrectionSampleCount; ++i)
                {
                    double t = i / 128.0;
                    bottomCorrections[i] = ComputeBottomTangentCorrection(t);
                    diagonalCorrections[i] = ComputeDiagonalTangentCorrection(t);
                    leftCorrections[i] = ComputeLeftTangentCorrection(t);
                }
                // Tables are assigned only after every sample is computed, and the early return
                // requires all three.
                bottomTangentCorrections = bottomCorrections;
                diagonalTangentCorrections = diagonalCorrections;
                leftTangentCorrections = leftCorrections;
            }
        }

        /// <summary>
        /// Catmull–Rom interpolation through the uniform samples, repeating end samples as outer
        /// neighbours. t = 0.5 gives scaled 64 and local 0, returning sample 64 exactly; t = 1
        /// gives i = 127, capped so i + 1 exists, and local 1, returning the last sample.
        /// </summary>
        private static GeoVector InterpolateCorrection(GeoVector[] corrections, double t)
        {
            double scaled = Clamp01(t) * (corrections.Length - 1);
            int i = Math.Min((int)Math.Floor(scaled), corrections.Length - 2);
            double local = scaled - i;
            int i0 = Math.Max(i - 1, 0);
            int i1 = i + 1;
            int i2 = Math.Min(i + 2, corrections.Length - 1);
            GeoVector m0 = corrections[i0], m1 = corrections[i], m2 = corrections[i1], m3 = corrections[i2];
            double u2 = local * local, u3 = u2 * local;
            return 0.5 * (2.0 * m1 + local * (m2 - m0) + u2 * (2.0 * m0 - 5.0 * m1 + 4.0 * m2 - m3) + u3 * (-m0 + 3.0 * m1 - 3.0 * m2 + m3));
        }

        /// <summary>
        /// The interpolated correction is faded by CompatibleCornerWeight, so it vanishes at both
        /// edge ends; the diagonal and left versions do the same.
        /// </summary>
        private GeoVector BottomTangentCorrection(double t)
        {
            EnsureTangentCorrections();
            GeoVector raw = InterpolateCorrection(bottomTangentCorrections, t);
            return CompatibleCornerWeight(t) * raw;
        }

        private GeoVector DiagonalTangentCorrection(double t)
        {
            EnsureTangentCorrections();
            GeoVector raw = InterpolateCorrection(diagonalTangentCorrections, t);
            return CompatibleCornerWeight(t) * raw;
        }

        private GeoVector LeftTangentCorrection(double t)
        {
            EnsureTangentCorrections();
            GeoVector raw = InterpolateCorrection(leftTangentCorrections, t);
            return CompatibleCornerWeight(t) * raw;
        }

        /// <summary>
        /// Fills values with the cubic Hermite basis at clamped t: [0] and [1] weight the start and
        /// end values, [2] and [3] the start and end derivatives. At t = 0.5 they are 0.5, 0.5,
        /// 0.125 and −0.125.
        /// </summary>
        private static void CubicHermiteBasis(double t, double[] values)
        {
            t = Clamp01(t);
            double t2 = t * t;
            double t3 = t2 * t;
            values[0] = 2.0 * t3 - 3.0 * t2 + 1.0;
            values[1] = -2.0 * t3 + 3.0 * t2;
            values[2] = t3 - 2.0 * t2 + t;
            values[3] = t3 - t2;
        }

        /// <summary>
        /// Reads the curve at a clamped parameter, mirrored when reverse is set so that parameter 0
        /// is the curve's end.
        /// </summary>
        private static GeoPoint OrientedCurvePoint(ICurve curve, bool reverse, double parameter)
        {
            return curve.PointAt(reverse ? 1.0 - Clamp01(parameter) : Clamp01(parameter));
        }

        /// <summary>
        /// Central difference of step 1e-5 on the oriented curve, one-sided at the ends; reading
        /// the curve mirrored also flips the derivative's sign.
        /// </summary>
        private static GeoVector OrientedCurveDerivative(ICurve curve, bool reverse, double parameter)
        {
            parameter = Clamp01(parameter);
            double h = 1e-5;
            double a = Math.Max(0.0, parameter - h), b = Math.Min(1.0, parameter + h);
            if (b <= a) return GeoVector.NullVector;
            return (OrientedCurvePoint(curve, reverse, b) - OrientedCurvePoint(curve, reverse, a)) / (b - a);
        }

        /// <summary>
        /// The same projection as TangentConstrainedDirection, but for an oriented boundary and
        /// with the tangent from a finite difference instead of DirectionAt; any failure, including
        /// exceptions from the support, returns originalDirection.
        /// </summary>
        private static GeoVector ConstrainDirectionToSupport(ISurface support, ICurve boundary, bool reverseBoundary,
            double parameter, GeoVector originalDirection)
        {
            if (support == null || originalDirection.IsNullVector()) return originalDirection;
            try
            {
                GeoPoint point = OrientedCurvePoint(boundary, reverseBoundary, parameter);
                GeoVector tangent = OrientedCurveDerivative(boundary, reverseBoundary, parameter);
                if (tangent.IsNullVector()) return originalDirection;
                tangent.Norm();
                GeoVector normal = support.GetNormal(support.PositionOf(point));
                if (normal.IsNullVector()) return originalDirection;
                normal.Norm();
                GeoVector constrained = normal ^ tangent;
                if (constrained.IsNullVector()) return originalDirection;
                constrained.Norm();
                if (constrained * originalDirection < 0.0) constrained.Reverse();
                double tangential = originalDirection * tangent;
                GeoVector component = originalDirection - tangential * tangent;
                double length = component.Length;
                if (length <= 1e-14) length = originalDirection.Length;
                return tangential * tangent + length * constrained;
            }
            catch
            {
                return originalDirection;
            }
        }

        /// <summary>
        /// Evaluates a bicubic Hermite patch collapsed onto collapsedVertex: parameter0 runs from 0
        /// at that corner to 1 on the opposite base edge, and level runs along the base from railA
        /// to railB. The result is a boolean sum: a Hermite blend across level of the rails and
        /// their cross derivatives, plus a Hermite blend across parameter0 of apex, base point and
        /// their derivatives, minus the tensor-product term from the cached corner table.
        /// </summary>
        private GeoPoint EvaluateCollapsedHermite(double u, double v)
        {
            double w = Math.Max(0.0, 1.0 - u - v);
            double a = Math.Max(0.0, u);
            double b = Math.Max(0.0, v);
            ICurve baseCurve;
            bool reverseBase;
            ICurve railA;
            bool reverseRailA;
            ICurve railB;
            bool reverseRailB;
            ISurface baseSupport;
            ISurface railASupport;
            ISurface railBSupport;
            double parameter0;
            double level;
            // For corner 0, parameter0 = u + v and level = v / (u + v); the base is the diagonal
            // and the rails are bottom and left read from corner 0. The other corners rotate these
            // roles, reversing rails so each one starts at the collapsed corner.
            if (collapsedVertex == 0)
            {
                parameter0 = a + b;
                // At the apex level is undefined and set to 0.5, but the point there is returned
                // before level is used.
                level = parameter0 > 1e-14 ? b / parameter0 : 0.5;
                baseCurve = diagonal;
                reverseBase = false;
                baseSupport = diagonalSupport;
                railA = bottom;
                reverseRailA = false;
                railASupport = bottomSupport;
                railB = left;
                reverseRailB = false;
                railBSupport = leftSupport;
            }
            else if (collapsedVertex == 1)
            {
                parameter0 = w + b;
                level = parameter0 > 1e-14 ? b / parameter0 : 0.5;
                baseCurve = left;
                reverseBase = false;
                baseSupport = leftSupport;
                railA = bottom;
                reverseRailA = true;
                railASupport = bottomSupport;
                railB = diagonal;
                reverseRailB = false;
                railBSupport = diagonalSupport;
            }
            else
            {
                parameter0 = w + a;
                level = parameter0 > 1e-14 ? a / parameter0 : 0.5;
                baseCurve = bottom;
                reverseBase = false;
                baseSupport = bottomSupport;
                railA = left;
                reverseRailA = true;
                railASupport = leftSupport;
                railB = diagonal;
                reverseRailB = true;
                railBSupport = diagonalSupport;
            }
            parameter0 = Clamp01(parameter0);
            level = Clamp01(level);
            // collapsed is the rails' common start; the whole parameter0 = 0 side maps onto it.
            GeoPoint collapsed = OrientedCurvePoint(railA, reverseRailA, 0.0);
            if (parameter0 <= 1e-12) return collapsed;
            GeoPoint bStart = OrientedCurvePoint(baseCurve, reverseBase, 0.0);
            GeoPoint bEnd = OrientedCurvePoint(baseCurve, reverseBase, 1.0);

            GeoPoint RailAPoint(double parameter)
            {
                return OrientedCurvePoint(railA, reverseRailA, parameter);
            }
            GeoPoint RailBPoint(double parameter)
            {
                return OrientedCurvePoint(railB, reverseRailB, parameter);
            }
            GeoPoint BasePoint(double parameter)
            {
                return OrientedCurvePoint(baseCurve, reverseBase, parameter);
            }
            GeoVector RailADerivative(double parameter)
            {
                return OrientedCurveDerivative(railA, reverseRailA, parameter);
            }
            GeoVector RailBDerivative(double parameter)
            {
                return OrientedCurveDerivative(railB, reverseRailB, parameter);
            }
            GeoVector BaseDerivative(double parameter)
            {
                return OrientedCurveDerivative(baseCurve, reverseBase, parameter);
            }
            GeoVector LinearBase(double parameter)
            {
                return (1.0 - parameter) * (bStart - GeoPoint.Origin) + parameter * (bEnd - GeoPoint.Origin);
            }
            GeoVector BaseCorrection(double parameter)
            {
                return BasePoint(parameter) - GeoPoint.Origin - LinearBase(parameter);
            }
            // Cross derivative along level at railA. At parameter0 = 0 the rails meet, so the raw
            // value is zero; at 1 the rail difference cancels bStart − bEnd, leaving the base
            // curve's derivative at its start. The raw value is then turned into railA's support
            // plane.
            GeoVector Sigma(double parameter)
            {
                GeoVector raw = RailBPoint(parameter) - RailAPoint(parameter) +
                    parameter * (BaseDerivative(0.0) + (bStart - bEnd));
                return ConstrainDirectionToSupport(railASupport, railA, reverseRailA, parameter, raw);
            }
            // Mirror of Sigma at railB, reaching the base derivative at the base's far end and
            // constrained by railB's support.
            GeoVector RightSigma(double parameter)
            {
                GeoVector raw = RailBPoint(parameter) - RailAPoint(parameter) +
                    parameter * (BaseDerivative(1.0) + (bStart - bEnd));
                return ConstrainDirectionToSupport(railBSupport, railB, reverseRailB, parameter, raw);
            }
            // Derivative along parameter0 at level parameter and rail position railLevel: the
            // rails' derivatives at railLevel blended linearly by level, plus the base curve's
            // offset from its chord at that level.
            GeoVector RailDerivative(double parameter, double railLevel)
            {
                return (1.0 - parameter) * RailADerivative(railLevel) +
                    parameter * RailBDerivative(railLevel) + BaseCorrection(parameter);
            }
            // ApexDerivative uses rail position 0; BaseSideDerivative uses rail position 1 and is
            // projected into the base support's tangent plane.
            GeoVector ApexDerivative(double parameter)
            {
                return RailDerivative(parameter, 0.0);
            }
            GeoVector BaseSideDerivative(double parameter)
            {
                return ConstrainDirectionToSupport(baseSupport, baseCurve, reverseBase, parameter,
                    RailDerivative(parameter, 1.0));
            }
            // Differences a vector function with step 1e-4, one-sided at 0 or 1; used only for the
            // twist entries.
            GeoVector VectorDerivative(Func<double, GeoVector> values, double parameter)
            {
                double lower = Math.Max(0.0, parameter - 1e-4);
                double upper = Math.Min(1.0, parameter + 1e-4);
                if (upper <= lower) return GeoVector.NullVector;
                return (values(upper) - values(lower)) / (upper - lower);
            }

            // Table rows follow the level basis (railA value, railB value, Sigma, RightSigma) and
            // columns the parameter0 basis (apex value, base value, apex derivative, base-side
            // derivative). It is built once under the lock and reused until the caches are
            // cleared.
            GeoVector[,] crossDerivatives = collapsedHermiteCorners;
            if (crossDerivatives == null)
            {
                if (tangentCorrectionSync == null) InitializeTransientState();
                lock (tangentCorrectionSync)
                {
                    crossDerivatives = collapsedHermiteCorners;
                    if (crossDerivatives == null)
                    {
                        crossDerivatives = new GeoVector[4, 4];
                        crossDerivatives[0, 0] = collapsed - GeoPoint.Origin;
                        crossDerivatives[0, 1] = bStart - GeoPoint.Origin;
                        crossDerivatives[0, 2] = RailADerivative(0.0);
                        crossDerivatives[0, 3] = RailADerivative(1.0);
                        crossDerivatives[1, 0] = collapsed - GeoPoint.Origin;
                        crossDerivatives[1, 1] = bEnd - GeoPoint.Origin;
                        crossDerivatives[1, 2] = RailBDerivative(0.0);
                        crossDerivatives[1, 3] = RailBDerivative(1.0);
                        crossDerivatives[2, 0] = Sigma(0.0);
                        crossDerivatives[2, 1] = Sigma(1.0);
                        crossDerivatives[3, 0] = RightSigma(0.0);
                        crossDerivatives[3, 1] = RightSigma(1.0);
                        // Each twist entry averages two estimates of the mixed derivative: the
                        // parameter0 change of the level derivative and the level change of the
                        // parameter0 derivative, which need not agree.
                        crossDerivatives[2, 2] = 0.5 * (VectorDerivative(Sigma, 0.0) + VectorDerivative(ApexDerivative, 0.0));
                        crossDerivatives[3, 2] = 0.5 * (VectorDerivative(RightSigma, 0.0) + VectorDerivative(ApexDerivative, 1.0));
                        crossDerivatives[2, 3] = 0.5 * (VectorDerivative(Sigma, 1.0) + VectorDerivative(BaseSideDerivative, 0.0));
                        crossDerivatives[3, 3] = 0.5 * (VectorDerivative(RightSigma, 1.0) + VectorDerivative(BaseSideDerivative, 1.0));
                        collapsedHermiteCorners = crossDerivatives;
                    }
                }
            }
            // xi blends across level using rail values and Sigma/RightSigma; eta blends across
            // parameter0 using apex, base point and their derivatives.
            double[] xi = new double[4], eta = new double[4];
            CubicHermiteBasis(level, xi);
            CubicHermiteBasis(parameter0, eta);
            GeoVector vector0 = xi[0] * (RailAPoint(parameter0) - GeoPoint.Origin) +
                xi[1] * (RailBPoint(parameter0) - GeoPoint.Origin) +
                xi[2] * Sigma(parameter0) + xi[3] * RightSigma(parameter0);
            GeoVector vector1 = eta[0] * (collapsed - GeoPoint.Origin) +
                eta[1] * (BasePoint(level) - GeoPoint.Origin) +
                eta[2] * ApexDerivative(level) + eta[3] * BaseSideDerivative(level);
            GeoVector mixed = GeoVector.NullVector;
            for (int i = 0; i < 4; ++i)
                for (int j = 0; j < 4; ++j)
                    mixed += xi[i] * eta[j] * crossDerivatives[i, j];
            // Adding both blends counts the shared corner data twice, so the tensor-product sum
            // over the table is subtracted once.
            GeoPoint representative = GeoPoint.Origin + vector0 + vector1 - mixed;
            return representative;
        }

        /// <summary>
        /// Uses the collapsed Hermite patch when enabled; otherwise returns the base alone if no
        /// support exists, or the base plus three faded edge corrections.
        /// </summary>
        private GeoPoint PointAtTriangle(double u, double v)
        {
            if (useCollapsedHermite)
                return EvaluateCollapsedHermite(u, v);
            GeoPoint linear = PointAtTriangleBase(u, v);
            if (bottomSupport == null && diagonalSupport == null && leftSupport == null)
                return linear;
            double w = Math.Max(0.0, 1.0 - u - v);
            double wv = v + w;
            // Each weight is linear in the distance from its own edge times a sixth power that
            // vanishes on a second edge, and CompatibleCornerWeight zeroes the correction on the
            // third, so every correction is zero on all three edges. Across its own edge the
            // weight's slope is 1, so on the bottom the v-derivative gains exactly
            // BottomTangentCorrection(u).
            double bottomWeight = wv > 1e-14 ? v * SixthPower(w / wv) : 0.0;
            double wu = u + w;
            double leftWeight = wu > 1e-14 ? u * SixthPower(w / wu) : 0.0;
            double wuv = w + u;
            double diagonalWeight = wuv > 1e-14 ? w * SixthPower(u / wuv) : 0.0;
            // The diagonal correction is looked up at v, the diagonal's parameter at the point (1
            // − v, v).
            GeoVector correction = bottomWeight * BottomTangentCorrection(u) +
                leftWeight * LeftTangentCorrection(v) +
                diagonalWeight * DiagonalTangentCorrection(v);
            return linear + correction;
        }

        public override GeoPoint PointAt(GeoPoint2D uv)
        {
            double u = Clamp01(uv.x);
            double v = Clamp01(uv.y);
            double outside = u + v;
            // u and v were clamped to 0..1 first, so (−1, 0.5) is evaluated as (0, 0.5) inside the
            // triangle.
            if (outside <= 1.0) return PointAtTriangle(u, v);

            // Outside the triangle we use a local affine extension along the radial
            // direction from the corresponding point in the triangle.
            double u0 = u / outside;
            double v0 = v / outside;
            GeoPoint q0 = PointAtTriangle(u0, v0);
            GeoPoint q1 = PointAtTriangle(Clamp01(0.99999 * u0), Clamp01(0.99999 * v0));
            // q1 is the same radial point scaled by 0.99999, so this backward difference
            // approximates the derivative with respect to the radial scale at 1. For (0.8, 0.6)
            // the triangle point is (4/7, 3/7) and the result is q0 + 0.4·du.
            GeoVector du = (q0 - q1) / 1e-5;
            return q0 + (outside - 1.0) * du;
        }

        /// <summary>
        /// Finite-difference derivative of PointAt along u or v with step 1e-6: central when both
        /// samples stay in the valid range 0..1 − (other coordinate), one-sided at either end of
        /// that range, and edge-curve directions when the range is shorter than the step.
        /// </summary>
        private GeoVector NumericalDirection(GeoPoint2D uv, bool alongU)
        {
            double u = Clamp01(uv.x), v = Clamp01(uv.y);
            double parameter = alongU ? u : v;
            double upper = alongU ? Math.Max(0.0, 1.0 - v) : Math.Max(0.0, 1.0 - u);
            double h = Math.Min(1e-6, Math.Max(upper, 1.0) * 1e-6);
            GeoPoint2D minus = new GeoPoint2D(u, v), plus = new GeoPoint2D(u, v);
            if (parameter > h && parameter < upper - h)
            {
                if (alongU) { minus.x -= h; plus.x += h; }
                else { minus.y -= h; plus.y += h; }
                return (PointAt(plus) - PointAt(minus)) / (2.0 * h);
            }
            if (parameter <= h && upper > h)
            {
                if (alongU) plus.x += h; else plus.y += h;
                return (PointAt(plus) - PointAt(minus)) / h;
            }
            if (parameter >= upper - h && parameter > h)
            {
                if (alongU) minus.x -= h; else minus.y -= h;
                return (PointAt(plus) - PointAt(minus)) / h;
            }
            // Reached only when the range is shorter than the step, near (0, 1) for u and near (1,
            // 0) for v. At (0, 1) exactly, the u-direction is the reversed end direction of the
            // diagonal, otherwise the bottom's start direction; at (1, 0) the v-direction is the
            // diagonal's start direction, otherwise the left's start direction.
            if (alongU)
                return v >= 1.0 - 1e-12 ? -diagonal.EndDirection : bottom.StartDirection;
            return u >= 1.0 - 1e-12 ? diagonal.StartDirection : left.StartDirection;
        }

        /// <summary>
        /// Derivatives are length-capped before PositionOf's Gauss–Newton step or DerivationAt use
        /// them.
        /// </summary>
        public override GeoVector UDirection(GeoPoint2D uv)
        {
            return LimitDirection(NumericalDirection(uv, true));
        }

        public override GeoVector VDirection(GeoPoint2D uv)
        {
            return LimitDirection(NumericalDirection(uv, false));
        }

        /// <summary>
        /// Caps a derivative at eight times the longest edge chord, taken as at least 1, leaving
        /// NaN or infinite lengths untouched. With chords 2, 3 and 1 the cap is 24, so a 48-long
        /// vector is halved.
        /// </summary>
        private GeoVector LimitDirection(GeoVector direction)
        {
            double scale = Math.Max(Math.Max(bottom.StartPoint | bottom.EndPoint,
                left.StartPoint | left.EndPoint), Math.Max(diagonal.StartPoint | diagonal.EndPoint, 1.0));
            double maximum = scale * 8.0;
            double length = direction.Length;
            if (double.IsFinite(length) && length > maximum)
                return (maximum / length) * direction;
            return direction;
        }

        /// <summary>
        /// Raises negative coordinates to 0 and, if the sum then exceeds 1, scales both onto the
        /// diagonal: (0.9, 0.6) becomes (0.6, 0.4).
        /// </summary>
        private static GeoPoint2D ClampToTriangle(GeoPoint2D uv)
        {
            double u = Math.Max(0.0, uv.x), v = Math.Max(0.0, uv.y), sum = u + v;
            if (sum > 1.0) { u /= sum; v /= sum; }
            return new GeoPoint2D(u, v);
        }

        /// <summary>
        /// Finds the parameter whose PointAt is nearest the point, tracking the best distance
        /// across guesses: the projection onto the plane of the corner triangle, projections onto
        /// each edge, and 45 grid parameters at step 1/8. Up to 24 Gauss–Newton steps then start
        /// from the best guess. The result is the best point visited, not necessarily the last
        /// iterate, and always lies in the closed triangle.
        /// </summary>
        public override GeoPoint2D PositionOf(GeoPoint point)
        {
            double bestDistance = double.MaxValue;
            GeoPoint2D best = new GeoPoint2D(1.0 / 3.0, 1.0 / 3.0);
            GeoPoint p0 = bottom.StartPoint;
            GeoVector e1 = bottom.EndPoint - p0;
            GeoVector e2 = left.EndPoint - p0;
            GeoVector ep = point - p0;
            double a11 = e1 * e1, a12 = e1 * e2, a22 = e2 * e2;
            double b1 = e1 * ep, b2 = e2 * ep;
            double det = a11 * a22 - a12 * a12;
            // Solves the 2×2 normal equations for the least-squares coefficients of e1 and e2; a
            // near-zero determinant, as with collinear corners, keeps the centroid guess.
            if (Math.Abs(det) > 1e-20)
                best = ClampToTriangle(new GeoPoint2D((b1 * a22 - b2 * a12) / det, (b2 * a11 - b1 * a12) / det));
            bestDistance = PointAt(best) | point;
            void ConsiderBoundary(ICurve curve, Func<double, GeoPoint2D> toUv)
            {
                try
                {
                    // Edge positions map to the matching side (t, 0), (0, t) or (1 − t, t); an
                    // exception from a curve's PositionOf only skips that edge.
                    double t = Clamp01(curve.PositionOf(point));
                    GeoPoint2D candidate = toUv(t);
                    double distance = PointAt(candidate) | point;
                    if (distance < bestDistance) { bestDistance = distance; best = candidate; }
                }
                catch { }
            }
            ConsiderBoundary(bottom, t => new GeoPoint2D(t, 0.0));
            ConsiderBoundary(left, t => new GeoPoint2D(0.0, t));
            ConsiderBoundary(diagonal, t => new GeoPoint2D(1.0 - t, t));
            // Multi-start the local solve from a coarse sampling of the parameter triangle.
            for (int i = 0; i <= 8; ++i)
            {
                for (int j = 0; j <= 8 - i; ++j)
                {
                    GeoPoint2D candidate = new GeoPoint2D(i / 8.0, j / 8.0);
                    double distance = PointAt(candidate) | point;
                    if (distance < bestDistance) { bestDistance = distance; best = candidate; }
                }
            }
            GeoPoint2D uv = best;
            for (int iteration = 0; iteration < 24; ++iteration)
            {
                GeoPoint residual = PointAt(uv);
                GeoVector residualVector = point - residual;
                GeoVector du = UDirection(uv), dv = VDirection(uv);
                double c11 = du * du, c12 = du * dv, c22 = dv * dv;
                double d1 = du * residualVector, d2 = dv * residualVector;
                double d = c11 * c22 - c12 * c12;
                if (Math.Abs(d) <= 1e-24) break;
                double step1 = (d1 * c22 - d2 * c12) / d;
                double step2 = (d2 * c11 - d1 * c12) / d;
                if (!double.IsFinite(step1) || !double.IsFinite(step2)) break;
                GeoPoint2D candidate = ClampToTriangle(new GeoPoint2D(uv.x + step1, uv.y + step2));
                double distance = PointAt(candidate) | point;
                // If the full step is worse than the best so far, the halfway point is taken once;
                // the iterate advances to it even if it is still worse, while best changes only on
                // improvement.
                if (distance > bestDistance)
                {
                    candidate = ClampToTriangle(new GeoPoint2D((uv.x + candidate.x) * 0.5, (uv.y + candidate.y) * 0.5));
                    distance = PointAt(candidate) | point;
                }
                uv = candidate;
                if (distance < bestDistance) { bestDistance = distance; best = candidate; }
                // Stops when the unclamped step sums to at most 1e-11.
                if (Math.Abs(step1) + Math.Abs(step2) <= 1e-11) break;
            }
            return best;
        }

        /// <summary>
        /// Each of the three results makes its own PointAt evaluations, so no work is shared
        /// between them.
        /// </summary>
        public override void DerivationAt(GeoPoint2D uv, out GeoPoint location, out GeoVector du, out GeoVector dv)
        {
            location = PointAt(uv);
            du = UDirection(uv);
            dv = VDirection(uv);
        }

        /// <summary>
        /// Returns a copy of source trimmed to [start, end]; when start &gt; end it trims to [end,
        /// start] and reverses, so the copy runs from source(start) to source(end).
        /// </summary>
        private static ICurve TrimmedClone(ICurve source, double start, double end)
        {
            ICurve result = source.Clone();
            if (start <= end) result.Trim(start, end);
            else
            {
                result.Trim(end, start);
                result.Reverse();
            }
            return result;
        }

        /// <summary>
        /// u = 0 is the left edge and returns a trimmed copy of that curve; any other u gives a
        /// surface curve along the straight parameter line, which past u + v = 1 runs through the
        /// extrapolated region.
        /// </summary>
        public override ICurve FixedU(double u, double vmin, double vmax)
        {
            if (Math.Abs(u) <= 1e-12) return TrimmedClone(left, vmin, vmax);
            return new SurfaceCurve(this, new Line2D(new GeoPoint2D(u, vmin), new GeoPoint2D(u, vmax)));
        }

        /// <summary>
        /// v = 0 returns a trimmed copy of the bottom curve; other values give a surface curve
        /// along the parameter line.
        /// </summary>
        public override ICurve FixedV(double v, double umin, double umax)
        {
            if (Math.Abs(v) <= 1e-12) return TrimmedClone(bottom, umin, umax);
            return new SurfaceCurve(this, new Line2D(new GeoPoint2D(umin, v), new GeoPoint2D(umax, v)));
        }

        /// <summary>
        /// A 2D curve whose two end points lie on one edge becomes a trimmed copy of that edge, the
        /// diagonal trimmed by the end points' v because diagonal(t) sits at (1 − t, t). Only end
        /// points are tested, edges in the order bottom, left, diagonal; anything else becomes a
        /// surface curve over a clone of curve2d, and null returns null.
        /// </summary>
        public override ICurve Make3dCurve(ICurve2D curve2d)
        {
            if (curve2d == null) return null;
            GeoPoint2D a = curve2d.StartPoint, b = curve2d.EndPoint;
            if (Math.Abs(a.y) <= 1e-12 && Math.Abs(b.y) <= 1e-12) return TrimmedClone(bottom, a.x, b.x);
            if (Math.Abs(a.x) <= 1e-12 && Math.Abs(b.x) <= 1e-12) return TrimmedClone(left, a.y, b.y);
            if (Math.Abs(a.x + a.y - 1.0) <= 1e-12 && Math.Abs(b.x + b.y - 1.0) <= 1e-12)
                return TrimmedClone(diagonal, a.y, b.y);
            return new SurfaceCurve(this, curve2d.Clone());
        }

        /// <summary>
        /// Reports the unit square; only the half with u + v ≤ 1 is the patch itself, the rest is
        /// served by PointAt's extrapolation.
        /// </summary>
        public override void GetNaturalBounds(out double umin, out double umax, out double vmin, out double vmax)
        {
            umin = 0.0;
            umax = 1.0;
            vmin = 0.0;
            vmax = 1.0;
        }

        /// <summary>
        /// The constructor clones its arguments again and, outside Hermite mode, rescores the
        /// corner, so collapsedVertex is copied afterwards to keep this patch's choice.
        /// </summary>
        public override ISurface Clone()
        {
            TriangularBoundarySurface result = new TriangularBoundarySurface(bottom.Clone(),
                diagonal.Clone(), left.Clone(), bottomSupport != null ? bottomSupport.Clone() : null,
                diagonalSupport != null ? diagonalSupport.Clone() : null,
                leftSupport != null ? leftSupport.Clone() : null, useCollapsedHermite);
            result.collapsedVertex = collapsedVertex;
            return result;
        }

        /// <summary>
        /// Builds a transformed copy from modified clones of the curves and supports, keeping this
        /// patch's corner index and mode.
        /// </summary>
        public override ISurface GetModified(ModOp m)
        {
            TriangularBoundarySurface result = new TriangularBoundarySurface(bottom.CloneModified(m),
                diagonal.CloneModified(m), left.CloneModified(m), bottomSupport != null ? bottomSupport.GetModified(m) : null,
                diagonalSupport != null ? diagonalSupport.GetModified(m) : null,
                leftSupport != null ? leftSupport.GetModified(m) : null, useCollapsedHermite);
            result.collapsedVertex = collapsedVertex;
            return result;
        }

        /// <summary>
        /// Replaces the curves by transformed copies but transforms the supports in place, then
        /// clears every cache and refreshes the base class, since all cached data depends on the
        /// geometry.
        /// </summary>
        public override void Modify(ModOp m)
        {
            bottom = bottom.CloneModified(m);
            diagonal = diagonal.CloneModified(m);
            left = left.CloneModified(m);
            if (bottomSupport != null) bottomSupport.Modify(m);
            if (diagonalSupport != null) diagonalSupport.Modify(m);
            if (leftSupport != null) leftSupport.Modify(m);
            InvalidateTangentCorrections();
            ResetSweepDefinition(bottom, left, false);
        }

        /// <summary>
        /// Deep-copies another patch of this type, including corner index and mode; any other
        /// surface type throws ArgumentException.
        /// </summary>
        public override void CopyData(ISurface copyFrom)
        {
            TriangularBoundarySurface source = copyFrom as TriangularBoundarySurface;
            if (source == null) throw new System.ArgumentException("Surface type mismatch.");
            bottom = source.bottom.Clone();
            diagonal = source.diagonal.Clone();
            left = source.left.Clone();
            bottomSupport = source.bottomSupport != null ? source.bottomSupport.Clone() : null;
            diagonalSupport = source.diagonalSupport != null ? source.diagonalSupport.Clone() : null;
            leftSupport = source.leftSupport != null ? source.leftSupport.Clone() : null;
            collapsedVertex = source.collapsedVertex;
            useCollapsedHermite = source.useCollapsedHermite;
            InvalidateTangentCorrections();
            ResetSweepDefinition(bottom, left, false);
        }

        /// <summary>
        /// Swaps the roles of u and v: bottom and left trade places, with their supports, and the
        /// diagonal is reversed so it again runs from the new bottom's end to the new left's end.
        /// Corner 0 stays where it is while corners 1 and 2 trade places, so the index follows; the
        /// swap is returned as a ModOp2D.
        /// </summary>
        public override ModOp2D ReverseOrientation()
        {
            ICurve temporary = bottom;
            bottom = left;
            left = temporary;
            ISurface supportTemporary = bottomSupport;
            bottomSupport = leftSupport;
            leftSupport = supportTemporary;
            diagonal.Reverse();
            if (collapsedVertex == 1) collapsedVertex = 2;
            else if (collapsedVertex == 2) collapsedVertex = 1;
            InvalidateTangentCorrections();
            ResetSweepDefinition(bottom, left, false);
            return new ModOp2D(0.0, 1.0, 0.0, 1.0, 0.0, 0.0);
        }

        /// <summary>
        /// Shows only a titled group with no child entries.
        /// </summary>
        public override IPropertyEntry GetPropertyEntry(IFrame frame)
        {
            return new GroupProperty("TriangularBoundarySurface", Array.Empty<IPropertyEntry>());
        }

        /// <summary>
        /// Exports a bicubic NURBS whose 17×17 poles are PointAt samples at step 1/16 over the
        /// whole unit square, including the extrapolated half past u + v = 1. The 21 knots are
        /// clamped and uniform: four zeros, 13 interior values (i − 3)/14, four ones. As samples
        /// serve as poles, the exported surface passes through the four corner samples and
        /// elsewhere follows them as a control net.
        /// </summary>
        int IExportStep.Export(ExportStep export, bool topLevel)
        {
            const int n = 16;
            GeoPoint[,] poles = new GeoPoint[n + 1, n + 1];
            double[] knots = new double[n + 5];
            for (int i = 0; i < knots.Length; ++i) knots[i] = Clamp01((i - 3) / (double)(n - 2));
            for (int i = 0; i <= n; ++i)
            {
                double u = i / 16.0;
                for (int j = 0; j <= n; ++j)
                {
                    double v = j / 16.0;
                    poles[i, j] = PointAt(new GeoPoint2D(u, v));
                }
            }
            NurbsSurface exportSurface = new NurbsSurface(poles, 3, 3, knots, knots, false, false);
            exportSurface.ScaleKnots(0, 1, 0, 1);
            return ((IExportStep)exportSurface).Export(export, topLevel);
        }

        /// <summary>
        /// Writes the base sweep entries with fixed values (invalid normal, range 0..1, no parallel
        /// transport) beside the triangle entries; supports are written only when present, which
        /// the reading constructor handles by catching the missing-key exception.
        /// </summary>
        void ISerializable.GetObjectData(SerializationInfo info, StreamingContext context)
        {
            info.AddValue("ToSweep", SweepCurve, SweepCurve.GetType());
            info.AddValue("Along", AlongCurve, AlongCurve.GetType());
            info.AddValue("Normal", GeoVector.Invalid, typeof(GeoVector));
            info.AddValue("Vmin", 0.0, typeof(double));
            info.AddValue("Vmax", 1.0, typeof(double));
            info.AddValue("UseParallelTransport", false, typeof(bool));
            info.AddValue("TriangleBottom", bottom, bottom.GetType());
            info.AddValue("TriangleDiagonal", diagonal, diagonal.GetType());
            info.AddValue("TriangleLeft", left, left.GetType());
            info.AddValue("TriangleCollapsedVertex", collapsedVertex, typeof(int));
            info.AddValue("TriangleUseCollapsedHermite", useCollapsedHermite, typeof(bool));
            if (bottomSupport != null) info.AddValue("TriangleBottomSupport", bottomSupport, bottomSupport.GetType());
            if (diagonalSupport != null) info.AddValue("TriangleDiagonalSupport", diagonalSupport, diagonalSupport.GetType());
            if (leftSupport != null) info.AddValue("TriangleLeftSupport", leftSupport, leftSupport.GetType());
        }
    }
}
