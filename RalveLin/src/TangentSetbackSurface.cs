/*
 * Builds a parametric surface on the unit square whose south (v = 0), north (v = 1) and east (u =
 * 1) edges follow chains of curves lying on support surfaces, and whose west edge is either a
 * single pole point or a fourth chain. Each Boundary maps a normalized parameter t in [0, 1] to
 * its chain by projecting onto the chord from its first to its last point and inverting that
 * projection numerically. The surface point is a blended interpolation of the boundaries, plus
 * per-edge correction vectors that cancel the component of the cross-edge derivative along each
 * support's normal, faded out near corners and smoothed near east-boundary knots. Derivatives are
 * assembled analytically from the same pieces, with finite differences only for the derivatives of
 * the corrections. Results are memoized in fixed-size lock-free caches, created on first use with
 * Interlocked.CompareExchange and discarded whenever the geometry or orientation they depend on
 * changes.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Serialization;
using System.Threading;
using RalveLin.Curve2D;
using RalveLin.GeoObject;

namespace RalveLin {
    /// <summary>
    /// Tangent surface spanning a setback between its south, north and east
    /// boundaries and a pole or west boundary.  Each edge carries a skirt
    /// correction that removes the normal component of the cross-boundary
    /// derivative.  Near the knots of the east boundary this correction is
    /// blended by cubic Hermite interpolation over a distance-dependent width.
    /// </summary>
    [Serializable]
    internal sealed partial class TangentSetbackSurface : GeneralSweptCurve, ISerializable {
        /// <summary>
        /// One boundary chain: piece i is curves[i] evaluated on supports[i], and all pieces share
        /// one normalized parameter t derived from the projection onto parameterAxis.
        /// </summary>
        [Serializable]
        internal sealed class Boundary : IJsonSerialize {
            internal ISurface[] supports;
            internal ICurve2D[] curves;
            /// <summary>
            /// knots[i] is the normalized t where piece i starts; knots[0] is 0, knots[n] is 1, and
            /// the constructor rejects gaps below 1e-6.
            /// </summary>
            internal double[] knots;
            /// <summary>
            /// Chord direction, the projection of the first point onto it, and the chord length;
            /// all three stay at their defaults for a single-piece chain, which uses the curve
            /// parameter as t directly.
            /// </summary>
            internal GeoVector parameterAxis;
            internal double origin, span;

            /// <summary>
            /// Per-t memo of point, direction and normal; not serialized or copied, so it is
            /// rebuilt lazily after loading or Copy.
            /// </summary>
            [NonSerialized]
            EvaluationCache<double, StationValue> stations;
            /// <summary>
            /// For each piece, 17 normalized projections at curve parameters k/16, used to bracket
            /// the inverse in Locate; built on first use.
            /// </summary>
            [NonSerialized]
            double[][] inverseSeeds;

            /// <summary>
            /// Replaces the station cache with a larger one, dropping any stations already cached.
            /// </summary>
            internal void PrepareStepCache() {
                stations = new EvaluationCache<double, StationValue>(16384);
            }

            /// <summary>
            /// Station results are lazy, so asking only for a point never evaluates a normal, and
            /// the piece lookup in Locate runs at most once per station.
            /// </summary>
            sealed class StationValue {
                internal readonly Lazy<GeoPoint> point;
                internal readonly Lazy<GeoVector> direction;
                internal readonly Lazy<GeoVector> normal;
                internal StationValue(Boundary owner, double t) {
                    Lazy<(int, double)> location = new Lazy<(int, double)>(() => owner.Locate(t));
                    point = new Lazy<GeoPoint>(() => { var (g, p) = location.Value; return owner.Point(g, p); });
                    // For a multi-piece chain the raw derivative d is rescaled by span/(d·axis),
                    // giving the derivative with respect to the normalized t, whose axis component
                    // is always span; a single piece returns the curve derivative unchanged.
                    direction = new Lazy<GeoVector>(() => { var (g, p) = location.Value; GeoVector d = owner.Derivative(g, p); return owner.curves.Length == 1 ? d : owner.span / (d * owner.parameterAxis) * d; });
                    // Normal of the support surface at the 2D point, normalized; it is used to
                    // remove the normal part of cross-edge derivatives.
                    normal = new Lazy<GeoVector>(() => { var (g, p) = location.Value; return owner.supports[g].GetNormal(owner.curves[g].PointAt(p)).Normalized; });
                }
            }

            /// <summary>
            /// Empty constructor used by Copy, which then fills every field directly.
            /// </summary>
            private Boundary() { }

            /// <summary>
            /// Clones the supports and curves, so later changes to the caller's objects do not
            /// reach this boundary.
            /// </summary>
            internal Boundary(ISurface[] supports, ICurve2D[] curves) {
                this.supports = supports.Select(s => s.Clone()).ToArray();
                this.curves = curves.Select(c => c.Clone()).ToArray();
                knots = new double[curves.Length + 1];
                knots[curves.Length] = 1;
                // A single piece needs no knots or axis: knots stays {0, 1} and Locate returns (0,
                // t).
                if (curves.Length == 1) return;
                // Chord from the start of the first piece to the end of the last; for a chain
                // whose ends are 10 units apart along it, span is 10 and origin is the start
                // point's projection.
                GeoPoint a = Point(0,0), b = Point(curves.Length - 1,1);
                parameterAxis = (b - a).Normalized;
                origin = (a - GeoPoint.Origin)*parameterAxis;
                span = (b - a)*parameterAxis;
                // Interior knots are the normalized projections of each piece's start point; for a
                // start point 4 units along a 10-unit chord, the knot is 0.4.
                for (int i = 1; i < curves.Length; i++)
                    knots[i] = ((Point(i,0) - GeoPoint.Origin)*parameterAxis - origin)/span;
                for (int i = 0; i < curves.Length; i++) {
                    // Each piece must advance along the axis at all 33 sample points, so the
                    // projection is strictly increasing and Locate can invert it; a fold or a
                    // too-short piece throws ArgumentException.
                    if (knots[i+1] - knots[i] < 1e-6) throw new ArgumentException("Non-monotone setback boundary.");
                    for (int j = 0; j <= 32; j++) if (Derivative(i, j / 32.0)*parameterAxis <= 1e-9)
                            throw new ArgumentException("Setback boundary folds in its parameter direction.");
                }
            }

            /// <summary>
            /// Evaluates piece i at its own curve parameter p; Derivative applies the chain rule
            /// through the support's u and v directions.
            /// </summary>
            GeoPoint Point(int i, double p) { return supports[i].PointAt(curves[i].PointAt(p)); }
            GeoVector Derivative(int i, double p) {
                GeoPoint2D uv = curves[i].PointAt(p); GeoVector2D d = curves[i].DirectionAt(p);
                return d.x*supports[i].UDirection(uv) + d.y*supports[i].VDirection(uv);
            }
            /// <summary>
            /// Inverts the normalized projection: finds the piece containing t, then the curve
            /// parameter on that piece whose projection equals t, to within 1e-12 in length units.
            /// </summary>
            internal (int index, double position) Locate(double t) {
                if (curves.Length == 1) return (0, t);
                // Picks the first piece whose end knot is at least t, so a t exactly on a knot
                // resolves to the end of the earlier piece; t beyond 1 lands on the last piece.
                int i = 0; while (i < curves.Length - 1 && t > knots[i+1]) i++;
                // Only one thread's seed table is kept; a thread that loses the CompareExchange
                // discards its own array and reads the published one.
                double[][] seeds = inverseSeeds;
                if (seeds == null) {
                    double[][] made = new double[curves.Length][];
                    for (int j = 0; j < curves.Length; j++) {
                        made[j] = new double[17];
                        for (int k = 0; k <= 16; k++) made[j][k] = ((Point(j,k/16.0) - GeoPoint.Origin)*parameterAxis - origin)/span;
                    }
                    Interlocked.CompareExchange(ref inverseSeeds, made, null);
                    seeds = inverseSeeds;
                }
                // Finds the sixteenth-interval [k0/16, (k0+1)/16] whose sampled projections
                // straddle t; fa and fb are the signed axis distances at its ends.
                int k0 = 0; while (k0 < 15 && t > seeds[i][k0+1]) k0++;
                double a = k0/16.0, b = (k0+1)/16.0, fa = (seeds[i][k0] - t)*span, fb = (seeds[i][k0+1] - t)*span;
                // If the samples do not bracket t, the bracket widens to the whole piece before
                // giving up.
                if (fa > 0 || fb < 0) { a = 0; b = 1; fa = (seeds[i][0] - t)*span; fb = (seeds[i][16] - t)*span; }
                // The bracketed search needs fa ≤ 0 ≤ fb with fb > fa; otherwise the Newton search
                // in LocateDirect is used.
                if (fa <= 0 && fb >= 0 && fb > fa) {
                    // Starts at the false-position point of the bracket, and oldValue is NaN so
                    // the first secant step fails the range test and falls back to false position.
                    double guess = a - fa*(b - a)/(fb - fa), previous = guess, oldValue = double.NaN;
                    for (int j = 0; j < 64; j++) {
                        double value = (Point(i,guess) - GeoPoint.Origin)*parameterAxis - origin - span*t;
                        if (Math.Abs(value) < 1e-12) break;
                        if (value > 0) { b = guess; fb = value; } else { a = guess; fa = value; }
                        // Secant step from the previous guess; a step leaving the open bracket is
                        // replaced by false position on the current bracket.
                        double next = guess - value*(guess - previous)/(value - oldValue); previous = guess; oldValue = value;
                        if (!(next > a && next < b)) next = a - fa*(b - a)/(fb - fa);
                        // Every eighth iteration bisects instead, so the bracket shrinks even when
                        // secant or false-position steps stall near one end.
                        guess = next > a && next < b && j % 8 != 7 ? next : 0.5*(a + b);
                    }
                    return (i, guess);
                }
                return LocateDirect(i, t);
            }
            (int, double) LocateDirect(int i, double t) {
                // Newton iteration using the analytic axis derivative, started from t's linear
                // position between the piece's knots and kept inside a shrinking [a, b] bracket by
                // bisecting when a step leaves it.
                double guess = (t - knots[i])/(knots[i+1] - knots[i]), a = 0, b = 1;
                for (int j = 0; j < 64; j++) {
                    double value = (Point(i,guess) - GeoPoint.Origin)*parameterAxis - origin - span*t;
                    if (Math.Abs(value) < 1e-12) break;
                    if (value > 0) b = guess; else a = guess;
                    double next = guess - value/(Derivative(i,guess)*parameterAxis);
                    guess = next > a && next < b ? next : 0.5*(a + b);
                }
                return (i, guess);
            }
            /// <summary>
            /// Creates a default 4096-slot cache when PrepareStepCache has not run; the
            /// CompareExchange keeps one cache if threads race.
            /// </summary>
            StationValue Station(double t) {
                if (stations == null)
                    Interlocked.CompareExchange(ref stations, new EvaluationCache<double, StationValue>(4096), null);
                return stations.GetOrAdd(t, value => new StationValue(this, value));
            }
            /// <summary>
            /// Each accessor shares the same cached station, so PointAt, DirectionAt and NormalAt
            /// for one t locate the piece once.
            /// </summary>
            internal GeoPoint PointAt(double t) { return Station(t).point.Value; }
            internal GeoVector DirectionAt(double t) { return Station(t).direction.Value; }
            internal GeoVector NormalAt(double t) { return Station(t).normal.Value; }
            /// <summary>
            /// Piece i as a 3D curve on its support; the surface constructors pass piece 0 of the
            /// south and east boundaries to the base class.
            /// </summary>
            internal ICurve SourceCurve(int i) { return new SurfaceCurve(supports[i], curves[i]); }

            /// <summary>
            /// Deep-copies supports, curves and knots; the seed table is shared by reference, since
            /// it is only replaced as a whole and never changed in place.
            /// </summary>
            internal Boundary Copy() {
                return new Boundary {
                    supports = supports.Select(s => s.Clone()).ToArray(), curves = curves.Select(c => c.Clone()).ToArray(), knots = (double[])knots.Clone(),
                    parameterAxis = parameterAxis, origin = origin, span = span, inverseSeeds = inverseSeeds
                };
            }
            /// <summary>
            /// Stores only the defining fields; stations and seeds are rebuilt lazily after
            /// loading.
            /// </summary>
            void IJsonSerialize.GetObjectData(IJsonWriteData data) {
                data.AddProperty("Supports", supports);
                data.AddProperty("Curves", curves);
                data.AddProperty("Knots", knots);
                data.AddProperty("ParameterAxis", parameterAxis);
                data.AddProperty("Origin", origin);
                data.AddProperty("Span", span);
            }
            void IJsonSerialize.SetObjectData(IJsonReadData data) {
                supports = data.GetProperty<ISurface[]>("Supports");
                curves = data.GetProperty<ICurve2D[]>("Curves");
                knots = data.GetProperty<double[]>("Knots");
                parameterAxis = data.GetProperty<GeoVector>("ParameterAxis");
                origin = data.GetDoubleProperty("Origin");
                span = data.GetDoubleProperty("Span");
            }
        }

        /// <summary>
        /// Bounded evaluation cache.  Each slot is published whole with a
        /// volatile write, so a reader never observes a half-written entry and
        /// the array is read without taking a lock.  Values are a deterministic
        /// function of the key, so two threads computing the same entry store
        /// the same result.
        /// </summary>
        sealed partial class EvaluationCache<TKey, TValue> {
            /// <summary>
            /// Key and value are published together as one immutable object, so a reader that gets
            /// an entry sees a matching pair.
            /// </summary>
            sealed class Entry {
                internal readonly TKey key;
                internal readonly TValue value;
                internal Entry(TKey key, TValue value) { this.key = key; this.value = value; }
            }

            /// <summary>
            /// One entry per slot; a key whose slot is taken by another key simply replaces it, so
            /// the cache holds at most capacity values and forgets older colliding ones.
            /// </summary>
            readonly Entry[] entries;

            internal EvaluationCache(int capacity) {
                entries = new Entry[capacity];
            }

            int Index(TKey key) {
                // xorshift-multiply avalanche.  Parameter grids are linearly
                // spaced, so their hashes also are; spreading the bits keeps
                // successive values out of the same slot.
                uint hash = unchecked((uint)EqualityComparer<TKey>.Default.GetHashCode(key));
                hash ^= hash >> 16;
                hash *= 0x7feb352d;
                hash ^= hash >> 15;
                hash *= 0x846ca68b;
                hash ^= hash >> 16;
                // The mixed 32-bit hash is reduced modulo the slot count.
                return (int)(hash % (uint)entries.Length);
            }

            /// <summary>
            /// On a miss the factory runs outside any lock; two threads may both compute the value,
            /// and the later write wins.
            /// </summary>
            internal TValue GetOrAdd(TKey key, Func<TKey, TValue> factory) {
                if (TryGetValue(key, out TValue result)) return result;
                result = factory(key);
                Volatile.Write(ref entries[Index(key)], new Entry(key, result));
                return result;
            }
        }

        protected override bool DeferSweepFrame { get { return true; } }

        /// <summary>
        /// Swaps in larger caches for every boundary and for the corrections before dense
        /// evaluation; the other caches keep their lazily created sizes.
        /// </summary>
        internal void PrepareStepEvaluationCache() {
            bottom.PrepareStepCache();
            top.PrepareStepCache();
            right.PrepareStepCache();
            left?.PrepareStepCache();
            corrections = new EvaluationCache<(int, double), GeoVector>(32768);
            correctionDerivatives = new EvaluationCache<(int, double), GeoVector>(32768);
        }

        /// <summary>
        /// Boundaries are kept in local coordinates; transform is applied only to results, and left
        /// is null in the pole form.
        /// </summary>
        Boundary bottom, top, right, left;
        /// <summary>
        /// When set, the north edge gets no correction and GetNormal does not use its support
        /// normal there.
        /// </summary>
        bool freeTop;
        /// <summary>
        /// Point shared by the whole west edge in the pole form, taken from the south boundary's
        /// start.
        /// </summary>
        GeoPoint pole;
        GeoVector poleNormal;
        /// <summary>
        /// When set, every public u is mirrored to 1 − u before evaluation, so the caches keyed by
        /// native u stay valid across ReverseOrientation.
        /// </summary>
        bool reversed;
        /// <summary>
        /// Zero means not yet computed; NormalSign fills it lazily and CopyData resets it.
        /// </summary>
        [NonSerialized] int normalSign;
        ModOp transform = ModOp.Identity;

        [NonSerialized] InverseSamples inverseSamples;
        [NonSerialized] EvaluationCache<(int, double), GeoVector> corrections, correctionDerivatives;
        /// <summary>
        /// These caches hold untransformed values keyed by native u, which is why Modify and
        /// ReverseOrientation can keep them.
        /// </summary>
        [NonSerialized] EvaluationCache<(double, double), GeoPoint> localPoints;
        [NonSerialized] EvaluationCache<(double, double, bool), GeoVector> localDirections;

        /// <summary>
        /// Sign of (∂u × ∂v)·n at the middle of the south edge, where n is the south support
        /// normal; GetNormal uses it so boundary normals point the same way as interior ones.
        /// </summary>
        int NormalSign() {
            return normalSign == 0
                ? normalSign = Math.Sign((D(0.5,0,true) ^ D(0.5,0,false))*bottom.NormalAt(0.5))
                : normalSign;
        }

        /// <summary>
        /// In the closed case the pole is one degenerate boundary; in the open
        /// case it is the west lateral edge.
        /// </summary>
        internal bool IsPole(double u) { return left == null && Math.Abs(reversed ? 1-u : u) < 1e-12; }
        internal bool HasFreeTop { get { return freeTop; } }
        /// <summary>
        /// Collects knot positions of the south and north chains as u values (mirrored when
        /// reversed) and of the east and west chains as v values, sorted and without duplicates.
        /// </summary>
        internal void GetBoundaryParameters(out double[] u, out double[] v) {
            u = Array.ConvertAll(bottom.knots.Concat(top.knots).Select(t => reversed ? 1-t : t).Distinct().OrderBy(t => t).ToArray(), t => t);
            v = Array.ConvertAll(right.knots.Concat(left?.knots ?? Array.Empty<double>()).Distinct().OrderBy(t => t).ToArray(), t => t);
        }
        /// <summary>
        /// In the pole form the whole west edge maps to one point, reported at u = 0, or u = 1 when
        /// reversed.
        /// </summary>
        public override double[] GetUSingularities() { return left == null ? new double[] { reversed ? 1 : 0 } : Array.Empty<double>(); }

        /// <summary>
        /// Pole form: copies the three boundaries, takes the pole from the south boundary's start
        /// and normalizes the pole normal.
        /// </summary>
        internal TangentSetbackSurface(Boundary bottom, Boundary top, Boundary right, GeoVector poleNormal)
            : base(bottom.SourceCurve(0), right.SourceCurve(0), true) {
            this.bottom = bottom.Copy();
            this.top = top.Copy();
            this.right = right.Copy();
            pole = bottom.PointAt(0);
            this.poleNormal = poleNormal.Normalized;
        }
        /// <summary>
        /// Open form: the west edge is a boundary, and its normal at t = 0 fills the pole-normal
        /// field.
        /// </summary>
        internal TangentSetbackSurface(Boundary bottom, Boundary top, Boundary right, Boundary left, bool freeTop)
            : this(bottom, top, right, left.NormalAt(0)) {
            this.left = left.Copy();
            this.freeTop = freeTop;
        }

        private TangentSetbackSurface(SerializationInfo info, StreamingContext context)
            : base(info, context) {
            bottom = (Boundary)info.GetValue("Bottom", typeof(Boundary));
            top = (Boundary)info.GetValue("Top", typeof(Boundary));
            right = (Boundary)info.GetValue("Right", typeof(Boundary));
            pole = (GeoPoint)info.GetValue("Pole", typeof(GeoPoint));
            poleNormal = (GeoVector)info.GetValue("PoleNormal", typeof(GeoVector));
            transform = (ModOp)info.GetValue("Transform", typeof(ModOp));
            reversed = info.GetBoolean("Reversed");
            // A stream lacking the Left or FreeTop entries loads as the pole form with freeTop
            // false.
            try {
                left = (Boundary)info.GetValue("Left", typeof(Boundary));
                freeTop = info.GetBoolean("FreeTop");
            } catch (SerializationException) { }
        }

        /// <summary>
        /// Bilinearly blended interpolation with the pole as the west value: at v = 0 the terms
        /// reduce to pole + (q − pole) + u(east(0) − pole) − u(southEast − pole) = q, the south
        /// point, and similar cancellations hold on the other edges when the chains meet at their
        /// corners.
        /// </summary>
        GeoPoint RawBasis(double u, double v) {
            GeoPoint q = bottom.PointAt(u), topP = top.PointAt(u), east = right.PointAt(v), southEast = right.PointAt(0), northEast = right.PointAt(1);
            GeoPoint raw = pole + (1 - v)*(q - pole) + v*(topP - pole) + u*(east - pole) - u*((1 - v)*(southEast - pole) + v*(northEast - pole));
            // In the open form, adds the west chain's deviation from its straight chord, weighted
            // by 1 − u so it vanishes on the east edge.
            return left == null ? raw : raw + (1 - u)*(left.PointAt(v) - left.PointAt(0) - v*(left.PointAt(1) - left.PointAt(0)));
        }
        /// <summary>
        /// Exact u-derivative of RawBasis, with boundary directions taken from the stations.
        /// </summary>
        GeoVector RawBasisU(double u, double v) {
            return (1-v)*bottom.DirectionAt(u) + v*top.DirectionAt(u) + (right.PointAt(v) - pole)
                - ((1-v)*(right.PointAt(0) - pole) + v*(right.PointAt(1) - pole))
                - (left == null ? GeoVector.NullVector : left.PointAt(v) - left.PointAt(0) - v*(left.PointAt(1) - left.PointAt(0)));
        }
        /// <summary>
        /// Exact v-derivative of RawBasis.
        /// </summary>
        GeoVector RawBasisV(double u, double v) {
            return top.PointAt(u) - bottom.PointAt(u) + u*right.DirectionAt(v) - u*(right.PointAt(1) - right.PointAt(0))
                + (left == null ? GeoVector.NullVector : (1-u)*(left.DirectionAt(v) - (left.PointAt(1) - left.PointAt(0))));
        }
        /// <summary>
        /// Negative of the pole-normal component of the u-derivative at the pole.
        /// </summary>
        GeoVector PoleCorrection(double v) {
            GeoVector tu = RawBasisU(0,v);
            return -(tu*poleNormal)*poleNormal;
        }

        GeoPoint Basis(double u, double v) {
            // The weight u(1 − u)² is 0 at both u = 0 and u = 1 and has slope 1 at u = 0, so the
            // point is unchanged on the west and east edges while the u-derivative at the pole
            // loses its pole-normal component.
            return RawBasis(u,v) + (left == null ? u*(1-u)*(1-u)*PoleCorrection(v) : GeoVector.NullVector);
        }
        GeoVector BasisU(double u, double v) {
            // 1 − 4u + 3u² is the derivative of u(1 − u)²; at u = 0 it is 1 and at u = 1 it is 0.
            return RawBasisU(u,v) + (left == null ? (1 - 4*u + 3*u*u)*PoleCorrection(v) : GeoVector.NullVector);
        }
        GeoVector BasisV(double u, double v) {
            // tu is the v-derivative of RawBasisU(0, v) in the pole form, so this term
            // differentiates the pole correction with respect to v.
            GeoVector tu = top.DirectionAt(0) - bottom.DirectionAt(0) + right.DirectionAt(v) - (right.PointAt(1) - right.PointAt(0));
            return RawBasisV(u,v) + (left == null ? -u*(1-u)*(1-u)*(tu*poleNormal)*poleNormal : GeoVector.NullVector);
        }

        /// <summary>
        /// Cached correction for an edge (0 south, 1 east, 2 north, 3 west) at that edge's own
        /// parameter t.
        /// </summary>
        GeoVector Correction(int edge, double t) {
            if (corrections == null)
                Interlocked.CompareExchange(ref corrections, new EvaluationCache<(int, double), GeoVector>(8192), null);
            var cache = corrections;
            var key = (edge, t);
            return cache.TryGetValue(key, out GeoVector value) ? value : cache.GetOrAdd(key, k => ComputeCorrection(k.Item1, k.Item2));
        }

        /// <summary>
        /// Takes the cross-edge derivative of the basis at the edge and returns minus its component
        /// along the edge's support normal; adding it to that derivative leaves a vector tangent to
        /// the support.
        /// </summary>
        GeoVector ComputeCorrection(int edge, double t) {
            GeoVector flux, normal;
            switch (edge) {
                case 0: flux = BasisV(t,0); normal = bottom.NormalAt(t); break;
                case 1: flux = BasisU(1,t); normal = right.NormalAt(t); break;
                // A free north edge has no support to match, so its correction is zero.
                case 2: if (freeTop) return GeoVector.NullVector; flux = BasisV(t,1); normal = top.NormalAt(t); break;
                // West edge: uses the pole normal in the pole form, otherwise the west boundary's
                // support normal.
                default: flux = BasisU(0,t); normal = left == null ? poleNormal : left.NormalAt(t); break;
            }
            return -(flux*normal)*normal;
        }
        /// <summary>
        /// Numerical derivative of a correction along its edge, cached separately.
        /// </summary>
        GeoVector CorrectionDerivative(int edge, double t) {
            if (correctionDerivatives == null)
                Interlocked.CompareExchange(ref correctionDerivatives, new EvaluationCache<(int, double), GeoVector>(8192), null);
            var cache = correctionDerivatives;
            var key = (edge, t);
            return cache.TryGetValue(key, out GeoVector value) ? value : cache.GetOrAdd(key, k => {
                double h = 1e-5;
                // On the east edge the step shrinks to a fifth of the distance to the nearest
                // knot, so the difference stencil does not straddle a knot; a t within 1e-12 of a
                // knot ignores that knot.
                if (k.Item1 == 1) foreach (double knot in right.knots) if (Math.Abs(k.Item2 - knot) > 1e-12) h = Math.Min(h, Math.Abs(k.Item2 - knot)*0.2);
                // The step never drops below 1e-9.
                h = Math.Max(h, 1e-9);
                // Near t = 0 a one-sided five-point formula keeps every sample inside [0, 1]; the
                // next branch mirrors it near t = 1.
                if (k.Item2 < 2*h) return (-25*Correction(k.Item1,k.Item2) + 48*Correction(k.Item1,k.Item2 + h) - 36*Correction(k.Item1,k.Item2 + 2*h) +
                    16*Correction(k.Item1,k.Item2 + 3*h) - 3*Correction(k.Item1,k.Item2 + 4*h))/(12*h);
                if (k.Item2 > 1 - 2*h) return (25*Correction(k.Item1,k.Item2) - 48*Correction(k.Item1,k.Item2 - h) + 36*Correction(k.Item1,k.Item2 - 2*h) -
                    16*Correction(k.Item1,k.Item2 - 3*h) + 3*Correction(k.Item1,k.Item2 - 4*h))/(12*h);
                // Fourth-order central difference for interior t.
                return (8*(Correction(k.Item1,k.Item2 + h) - Correction(k.Item1,k.Item2 - h)) -
                        (Correction(k.Item1,k.Item2 + 2*h) - Correction(k.Item1,k.Item2 - 2*h)))/(12*h);
            });
        }
        (GeoVector value, GeoVector derivative, bool blended) RightCorrection(double t, double distance) {
            // Near each interior east knot, the correction is replaced inside [knot − h, knot + h]
            // by a cubic Hermite curve through the correction values and derivatives at the
            // interval ends; it returns the value, its derivative in t, and whether blending
            // applied.
            for (int k = 1; k < right.knots.Length - 1; k++) {
                // h grows with the distance 1 − u from the east edge; for knots {0, 0.4, 1},
                // 0.45·min(0.4, 0.6) = 0.18 caps at 0.2 to 0.18, so at distance 0.5 the blend
                // covers (0.31, 0.49), and on the edge itself h is 0 and nothing is blended.
                double knot = right.knots[k], h = distance*Math.Min(0.2,0.45*Math.Min(knot - right.knots[k-1], right.knots[k+1] - knot));
                if (h <= 0 || t <= knot - h || t >= knot + h) continue;
                double lower = knot - h, upper = knot + h, width = 2*h;
                double a = (t-lower)/width, a2 = a*a, a3 = a2*a;
                var fl = Correction(1,lower);
                var fu = Correction(1,upper);
                var ml = CorrectionDerivative(1,lower);
                var mu = CorrectionDerivative(1,upper);
                // Standard Hermite basis in a = (t − lower)/width; the end tangents are scaled by
                // width because a is the local parameter, and the second entry is the derivative
                // with respect to t.
                return ((2*a3-3*a2+1)*fl + (a3-2*a2+a)*width*ml + (-2*a3+3*a2)*fu + (a3-a2)*width*mu,
                    ((6*a2-6*a)*fl + (-6*a2+6*a)*fu)/width + (3*a2-4*a+1)*ml + (3*a2-2*a)*mu, true);
            }
            // Outside every blending window the raw correction is used, with no derivative
            // reported.
            return (Correction(1,t), GeoVector.NullVector, false);
        }
        /// <summary>
        /// Central difference in the distance; with h at most a fifth of the distance, distance −
        /// 2h stays at least 0.6·distance and positive.
        /// </summary>
        GeoVector RightCorrectionDistanceDerivative(double t, double distance) {
            double h = Math.Min(1e-5, distance*0.2);
            return (8*(RightCorrection(t,distance + h).value - RightCorrection(t,distance - h).value) -
                (RightCorrection(t,distance + 2*h).value - RightCorrection(t,distance - 2*h).value))/(12*h);
        }
        /// <summary>
        /// Weight that is 1 along an edge and fades toward its corners: t²/(t² + d²)·(1 − t)²/((1 −
        /// t)² + d²); at t = 0.5, d = 0.5 it gives 0.5·0.5 = 0.25.
        /// </summary>
        static double CornerWeight(double t, double distance, bool collapsed = false) {
            double a=t*t, b=(1-t)*(1-t), c=distance*distance;
            // In the collapsed form only the t = 1 end fades, used for corrections along the south
            // and north edges in the pole form.
            if (collapsed) return b + c == 0 ? 0 : b/(b+c);
            // At a corner (t = 0 or 1 with d = 0) the weight is defined as 0 instead of dividing
            // zero by zero.
            if (a+c==0 || b+c==0) return 0;
            return a/(a+c)*b/(b+c);
        }

        /// <summary>
        /// Points on the four edges are returned exactly from the boundaries; interior points add
        /// each edge correction with a cubic weight that is 0 on its edge and has unit slope across
        /// it, times the corner weight.
        /// </summary>
        GeoPoint LocalPoint(double u, double v) {
            GeoPoint basis = Basis(u,v);
            if (u == 0) return left == null ? pole : left.PointAt(v);
            if (v == 0) return bottom.PointAt(u);
            if (v == 1) return top.PointAt(u);
            if (u == 1) return right.PointAt(v);
            // The signs make each weight's derivative into the surface +1 at its edge: for example
            // −(1 − u)u² has u-derivative 1 at u = 1.
            return basis + v*(1-v)*(1-v)*CornerWeight(u,v,left == null)*Correction(0,u)
                 - (1-u)*u*u*CornerWeight(v,1-u)*RightCorrection(v,1-u).value
                 - v*v*(1-v)*CornerWeight(u,1-v,left == null)*Correction(2,u)
                 + u*(1-u)*(1-u)*CornerWeight(v,u)*Correction(3,v);
        }

        /// <summary>
        /// Caches the untransformed point by native (u, v) and applies transform afterwards.
        /// </summary>
        public override GeoPoint PointAt(GeoPoint2D uv) {
            if (localPoints == null)
                Interlocked.CompareExchange(ref localPoints, new EvaluationCache<(double, double), GeoPoint>(8192), null);
            var cache = localPoints;
            var key = (reversed ? 1 - uv.x : uv.x, uv.y);
            return transform*(cache.TryGetValue(key, out GeoPoint value) ? value : cache.GetOrAdd(key, p => LocalPoint(p.Item1,p.Item2)));
        }
        /// <summary>
        /// Starts from the six closest of twenty-five grid samples and refines
        /// each by projected Gauss-Newton steps with step halving.  The closest
        /// point found is returned.
        /// </summary>
        public override GeoPoint2D PositionOf(GeoPoint point) {
            // The 25 seed points are in transformed space and orientation-dependent, so Modify,
            // ReverseOrientation and CopyData clear them.
            var samples = inverseSamples;
            if (samples == null) {
                // Grid values 0, 0.25, …, 1 clamped inward by 1e-5, so no seed sits exactly on an
                // edge.
                GeoPoint2D[] uv = Enumerable.Range(0,5).SelectMany(i => Enumerable.Range(0,5).Select(j => new GeoPoint2D(
                    Math.Clamp(i/4.0, 1e-5, 1-1e-5), Math.Clamp(j/4.0, 1e-5, 1-1e-5)))).ToArray();
                InverseSamples created = new InverseSamples { uv = uv, points = uv.Select(PointAt).ToArray() };
                Interlocked.CompareExchange(ref inverseSamples, created, null);
                samples = inverseSamples;
            }
            GeoPoint2D best = samples.uv[0];
            double bestDistance = double.MaxValue;
            // Only the six seeds nearest the target are refined; best keeps the closest point seen
            // over all of them.
            foreach (int i in Enumerable.Range(0, samples.uv.Length).OrderBy(i => samples.points[i] | point).Take(6)) {
                GeoPoint2D uv = samples.uv[i];
                for (int iteration = 0; iteration < 40; iteration++) {
                    GeoPoint q = PointAt(uv);
                    GeoVector r = point - q;
                    double distance = r.Length;
                    if (distance < bestDistance) { bestDistance = distance; best = uv; }
                    if (distance < 1e-10) return uv;
                    GeoVector xu = UDirection(uv), xv = VDirection(uv);
                    // Normal equations of the Gauss-Newton step: [a b; b c]·(du, dv) = (r·xu,
                    // r·xv), solved by Cramer's rule.
                    double a = xu*xu, b = xu*xv, c = xv*xv, determinant = a*c - b*b;
                    // A nearly singular system, as near the pole where the v-derivative vanishes,
                    // ends this seed's refinement.
                    if (determinant <= a*c*1e-14 || !double.IsFinite(determinant)) break;
                    double du = (r*xu*c - r*xv*b)/determinant, dv = (r*xv*a - r*xu*b)/determinant;
                    if (!double.IsFinite(du) || !double.IsFinite(dv)) break;
                    bool accepted = false;
                    // Halves the step up to 13 times, clamping into the unit square, and accepts
                    // the first candidate that is strictly closer; if none is, this seed stops.
                    for (int step = 0; step < 14; step++) {
                        double scale = Math.Pow(0.5, step);
                        GeoPoint2D candidate = new GeoPoint2D(Math.Clamp(uv.x + scale*du, 0, 1), Math.Clamp(uv.y + scale*dv, 0, 1));
                        if ((candidate - uv).Length < 1e-14) break;
                        if ((PointAt(candidate) | point) < distance) { uv = candidate; accepted = true; break; }
                    }
                    if (!accepted) break;
                }
            }
            return best;
        }

        /// <summary>
        /// Cached native derivative, along u when alongU is true, otherwise along v.
        /// </summary>
        GeoVector D(double u, double v, bool alongU) {
            if (localDirections == null)
                Interlocked.CompareExchange(ref localDirections, new EvaluationCache<(double, double, bool), GeoVector>(16384), null);
            var cache = localDirections;
            var key = (u,v,alongU);
            return cache.TryGetValue(key, out GeoVector value) ? value : cache.GetOrAdd(key, p => ComputeDirection(p.Item1,p.Item2,p.Item3));
        }

        GeoVector ComputeDirection(double u, double v, bool alongU) {
            // On the pole the v-derivative is the null vector; on other edges the along-edge
            // derivative comes from the boundary and the cross-edge one is the basis derivative
            // plus the edge correction.
            if (u == 0) return alongU ? BasisU(0,v) + Correction(3,v) : left == null ? GeoVector.NullVector : left.DirectionAt(v);
            if (u == 1) return alongU ? BasisU(1,v) + Correction(1,v) : right.DirectionAt(v);
            if (v == 0) return alongU ? bottom.DirectionAt(u) : BasisV(u,0) + Correction(0,u);
            if (v == 1) return alongU ? top.DirectionAt(u) : BasisV(u,1) + Correction(2,u);
            // dgk returns each corner weight with its derivatives in the first and second
            // argument; the east and north weights use the distances 1 − u and 1 − v.
            var dgk0 = dgk(u,v,left == null);
            var dgk1 = dgk(v,1-u);
            var dgk2 = dgk(u,1-v,left == null);
            var dgk3 = dgk(v,u);
            var rightCorrection = RightCorrection(v,1-u);
            double f0 = v*(1-v)*(1-v);
            double r1 = -(1-u)*u*u;
            double r2 = -v*v*(1-v);
            double f3 = u*(1-u)*(1-u);
            // Product rule over each term of LocalPoint; for the east term the distance 1 − u
            // falls as u rises, hence the minus signs on dgpp and on the distance derivative of
            // the blended correction.
            if (alongU) return BasisU(u,v) + f0*dgk0.dgp*Correction(0,u) + f0*dgk0.gp*CorrectionDerivative(0,u) +
                ((3*u*u-2*u)*dgk1.gp - r1*dgk1.dgpp)*rightCorrection.value - (rightCorrection.blended ?
                        (r1*dgk1.gp*RightCorrectionDistanceDerivative(v,1-u)) : GeoVector.NullVector) + r2*dgk2.dgp*Correction(2,u) + r2*dgk2.gp*CorrectionDerivative(2,u) +
                ((1-4*u+3*u*u)*dgk3.gp + f3*dgk3.dgpp)*Correction(3,v);
            // Same product rule in v; the east term uses the Hermite derivative inside a blending
            // window and the numerical correction derivative elsewhere.
            return BasisV(u,v) + ((1-4*v+3*v*v)*dgk0.gp + f0*dgk0.dgpp)*Correction(0,u) +
                r1*dgk1.dgp*rightCorrection.value + r1*dgk1.gp*(rightCorrection.blended ? rightCorrection.derivative : CorrectionDerivative(1,v)) +
                ((3*v*v-2*v)*dgk2.gp - r2*dgk2.dgpp)*Correction(2,u) + f3*dgk3.dgp*Correction(3,v) + f3*dgk3.gp*CorrectionDerivative(3,v);
        }
        public override GeoVector VDirection(GeoPoint2D uv) { return transform*D(reversed ? 1-uv.x : uv.x,uv.y,false); }
        /// <summary>
        /// On an edge with a support, the normal is built from that support's normal so the surface
        /// matches it exactly there; elsewhere it is the cross product of the derivatives.
        /// </summary>
        public override GeoVector GetNormal(GeoPoint2D uv) {
            double u = reversed ? 1-uv.x : uv.x;
            GeoVector nativeNormal = GeoVector.NullVector;
            // In the pole form the whole west edge reports the pole normal.
            if (Math.Abs(u) < 1e-12) nativeNormal = left == null ? poleNormal : left.NormalAt(uv.y);
            else if (u == 1) nativeNormal = right.NormalAt(uv.y);
            else if (uv.y == 0) nativeNormal = bottom.NormalAt(u);
            else if (uv.y == 1 && !freeTop) nativeNormal = top.NormalAt(u);
            if (!nativeNormal.IsNullVector()) {
                // Build a tangent frame from the boundary normal and map it
                // with the transform.
                GeoVector a = GeoVector.XAxis - GeoVector.XAxis*nativeNormal*nativeNormal;
                // If the normal is within about 6° of the x axis, the projected x axis is too
                // short to be a reliable tangent, so the y axis is used.
                if (a.Length < 0.1) a = GeoVector.YAxis - GeoVector.YAxis*nativeNormal*nativeNormal;
                GeoVector b = nativeNormal ^ a;
                // Transforming two tangents and crossing them yields the transformed normal
                // direction; the sign makes it agree with the interior orientation and with
                // reversal.
                return (reversed ? -1 : 1)*NormalSign()*(transform*a ^ transform*b);
            }
            return UDirection(uv) ^ VDirection(uv);
        }
        public override void DerivationAt(GeoPoint2D uv, out GeoPoint p, out GeoVector du, out GeoVector dv) {
            p = PointAt(uv); du = UDirection(uv); dv = VDirection(uv);
        }

        public override ICurve Make3dCurve(ICurve2D pc) { return new SurfaceCurve(this, pc); }
        public override ICurve FixedU(double u, double from, double to) { return Make3dCurve(new Line2D(new GeoPoint2D(u,from), new GeoPoint2D(u,to))); }
        public override ICurve FixedV(double v, double from, double to) { return Make3dCurve(new Line2D(new GeoPoint2D(from,v), new GeoPoint2D(to,v))); }
        /// <summary>
        /// The constructor copies the three boundaries and recomputes the pole; caches are not
        /// carried over.
        /// </summary>
        public override ISurface Clone() {
            return new TangentSetbackSurface(bottom, top, right, poleNormal) {
                left = left?.Copy(), freeTop = freeTop, transform = transform, reversed = reversed
            };
        }
        public override ISurface GetModified(ModOp m) { var s = (TangentSetbackSurface)Clone(); s.Modify(m); return s; }
        /// <summary>
        /// Keeps the new transform composed over the old and drops the seeds of PositionOf, which
        /// are in transformed space.
        /// </summary>
        public override void Modify(ModOp m) { transform = m*transform; inverseSamples = null; ResetSweepDefinition(bottom.SourceCurve(0), right.SourceCurve(0), false); }
        /// <summary>
        /// Copies all defining fields and clears every cache, since they belong to the previous
        /// geometry.
        /// </summary>
        public override void CopyData(ISurface source) {
            var s = (TangentSetbackSurface)source;
            bottom = s.bottom.Copy(); top = s.top.Copy(); right = s.right.Copy(); left = s.left?.Copy(); freeTop = s.freeTop;
            pole = s.pole; poleNormal = s.poleNormal; transform = s.transform; reversed = s.reversed; normalSign = 0; inverseSamples = null; corrections = null;
            correctionDerivatives = null; localPoints = null; localDirections = null;
            ResetSweepDefinition(bottom.SourceCurve(0), right.SourceCurve(0), false);
        }
        /// <summary>
        /// Flips the native mapping and returns the 2D map x ↦ 1 − x that converts old parameters
        /// to new ones.
        /// </summary>
        public override ModOp2D ReverseOrientation() {
            reversed = !reversed;
            inverseSamples = null;
            return ModOp2D.Translate(1, 0)*ModOp2D.Scale(-1, 1);
        }

        /// <summary>
        /// Looks for a boundary piece whose support has the same geometry as the given surface and
        /// whose edge passes within 1e-5 of the point at seed; returns the edge curve in this
        /// surface's parameters and the piece's curve in the support's parameters.
        /// </summary>
        internal bool TryContactCurve(GeoPoint2D seed, ISurface support, out ICurve2D onThis, out ICurve2D onSupport) {
            onThis = onSupport = null;
            GeoPoint p = PointAt(seed);
            foreach (var d in new[] { (bottom,0), (right,1), (top,2), (left,3) }) {
                if (d.Item1 == null || (d.Item2 == 2 && freeTop)) continue;
                var boundary = d.Item1;
                for (int i = 0; i < boundary.curves.Length; i++) {
                    // Compares the piece's support in world coordinates against the given surface
                    // over its natural bounds; m maps the piece's 2D curve into the other
                    // surface's parameters.
                    ISurface s = boundary.supports[i].GetModified(transform);
                    support.GetNaturalBounds(out var u0,out var u1,out var v0,out var v1);
                    if (!s.SameGeometry(boundary.curves[i].GetExtent(), support, new BoundingRect(u0,v0,u1,v1), 1e-8, out ModOp2D m)) continue;
                    var second = boundary.curves[i].GetModified(m);
                    ICurve2D first;
                    // The east edge needs a parameter curve following the normalized projection;
                    // other edges are straight lines, mirrored in u when reversed.
                    if (d.Item2 == 1) {
                        var c = new SurfaceCurve(s, boundary.curves[i]);
                        if (!TryRightPCurve(c, true, out first)) continue;
                    } else {
                        GeoPoint2D a = d.Item2 == 0 ? new GeoPoint2D(0,0) : d.Item2 == 2 ? new GeoPoint2D(0,1) : new GeoPoint2D(0,0);
                        GeoPoint2D b = d.Item2 == 0 ? new GeoPoint2D(1,0) : d.Item2 == 2 ? new GeoPoint2D(1,1) : new GeoPoint2D(0,1);
                        if (reversed) { a.x = 1-a.x; b.x = 1-b.x; }
                        first = new Line2D(a,b);
                    }
                    // Projects the seed onto the candidate edge and checks the surface point there
                    // against the seed's point.
                    double q = Math.Clamp(first.PositionOf(seed), 0, 1);
                    if ((PointAt(first.PointAt(q)) | p) <= 1e-5) { onThis = first; onSupport = second; return true; }
                }
            }
            return false;
        }

        /// <summary>
        /// Builds a parameter curve on this surface for a 3D curve lying along the east or north
        /// chain, trying east first; only multi-piece chains have an axis, so single-piece ones are
        /// skipped.
        /// </summary>
        internal bool TryRightPCurve(ICurve curve, bool forward, out ICurve2D result) {
            result = null;
            ICurve c = curve.CloneModified(transform.GetInverse());
            foreach (var edge in new[] { (right,false), (top,true) }) {
                if (edge.Item1.curves.Length == 1) continue;
                // The curve is taken back to local coordinates so its projection matches the
                // boundary's axis, origin and span.
                var raw = new RightPCurve(c, edge.Item1.parameterAxis, edge.Item1.origin, edge.Item1.span, reversed ? 0 : 1);
                ICurve2D candidate = raw;
                // For the north chain the east-style curve is passed through a 2D map that depends
                // on reversed; whatever map is used, the check below decides acceptance.
                if (edge.Item2) candidate = raw.GetModified(new ModOp2D(0,reversed ? -1 : 1,reversed ? 1 : 0,0,0,1));
                // Accepts only if all 129 samples lie inside the unit square, within 1e-7, and map
                // back to within 1e-7 of the curve.
                double worst = 0; for (int i = 0; i <= 128; i++) {
                    GeoPoint2D q = candidate.PointAt(i/128.0); if (q.x < -1e-7 || q.x > 1.0000001 || q.y < -1e-7 || q.y > 1.0000001) { worst = double.MaxValue; break; }
                    worst = Math.Max(worst, PointAt(q) | curve.PointAt(i/128.0));
                }
                if (worst <= 1e-7) { if (!forward) candidate.Reverse(); result = candidate; return true; }
            }
            return false;
        }

        /// <summary>
        /// Writes the sweep entries with fixed values, followed by the fields the serialization
        /// constructor reads back.
        /// </summary>
        void ISerializable.GetObjectData(SerializationInfo info, StreamingContext context) {
            info.AddValue("ToSweep", SweepCurve);
            info.AddValue("Along", AlongCurve);
            info.AddValue("Normal", GeoVector.Invalid);
            info.AddValue("Vmin", 0.0);
            info.AddValue("Vmax", 1.0);
            info.AddValue("UseParallelTransport", false);
            info.AddValue("Bottom", bottom);
            info.AddValue("Top", top);
            info.AddValue("Right", right);
            info.AddValue("Pole", pole);
            info.AddValue("PoleNormal", poleNormal);
            info.AddValue("Transform", transform);
            info.AddValue("Reversed", reversed);
            info.AddValue("Left", left);
            info.AddValue("FreeTop", freeTop);
        }

        /// <summary>
        /// Returns the corner weight gp of CornerWeight with its derivative dgp in t and dgpp in d;
        /// for example, the derivative of t²/(t² + d²) in t is 2td²/(t² + d²)².
        /// </summary>
        internal static (double gp, double dgp, double dgpp) dgk(double t, double d, bool collapsed = false) {
            double a = t*t, b = (1-t) * (1-t), c = a + d*d, e = b + d*d;
            if (collapsed) return (b/e, -2*(1-t)*d*d/(e*e), -2*d*b/(e*e));
            return (a*b/(c*e), 2*t*d*d/(c*c)*b/e - 2*(1-t)*d*d/(e*e)*a/c, -2*d*a/(c*c)*b/e - 2*d*b/(e*e)*a/c);
        }

        /// <summary>
        /// Seed parameters and their transformed points for PositionOf.
        /// </summary>
        sealed class InverseSamples {
            internal GeoPoint2D[] uv;
            internal GeoPoint[] points;
        }

        /// <summary>
        /// Parameter curve at a fixed u whose v coordinate is the projection of
        /// a 3D curve onto a boundary's parameter axis, scaled by the boundary
        /// span.
        /// </summary>
        [Serializable]
        sealed class RightPCurve : GeneralCurve2D, ISerializable {
            /// <summary>
            /// Curve in this surface's parameter space: u is fixed, v is the normalized projection
            /// of a 3D curve onto a chain axis, and a 2D transform is applied last.
            /// </summary>
            ICurve curve;
            GeoVector axis;
            double origin, span, u;
            bool reversed;
            ModOp2D transform = ModOp2D.Identity;
            internal RightPCurve(ICurve curve, GeoVector axis, double origin, double span, double u) {
                this.curve = curve.Clone(); this.axis = axis; this.origin = origin; this.span = span; this.u = u;
            }
            RightPCurve(SerializationInfo info, StreamingContext context) : base(info, context) {
                curve = (ICurve)info.GetValue("Curve", typeof(ICurve));
                axis = (GeoVector)info.GetValue("Axis", typeof(GeoVector));
                origin = info.GetDouble("Origin"); span = info.GetDouble("Span"); u = info.GetDouble("U");
                reversed = info.GetBoolean("Reversed");
                transform = (ModOp2D)info.GetValue("Transform", typeof(ModOp2D));
            }
            /// <summary>
            /// A 3D point at 7 units along an axis with origin 2 and span 10 gives v = 0.5.
            /// </summary>
            public override GeoPoint2D PointAt(double p) {
                return transform*new GeoPoint2D(u, (((curve.PointAt(reversed ? 1-p : p) - GeoPoint.Origin)*axis) - origin)/span);
            }
            /// <summary>
            /// Derivative of PointAt: the curve tangent's axis component divided by span, negated
            /// when reversed; the transform is applied to the vector.
            /// </summary>
            public override GeoVector2D DirectionAt(double p) {
                return transform*new GeoVector2D(0, (reversed ? -1 : 1)*(curve.DirectionAt(reversed ? 1-p : p)*axis)/span);
            }
            public override ICurve2D Clone() { return new RightPCurve(curve, axis, origin, span, u) { reversed = reversed, transform = transform }; }
            public override void Copy(ICurve2D source) { var r=(RightPCurve)source; curve=r.curve.Clone(); axis=r.axis; origin=r.origin; span=r.span; u=r.u; reversed=r.reversed; transform=r.transform; ClearTriangulation(); }
            /// <summary>
            /// Reversal reads the 3D curve from the other end instead of changing it.
            /// </summary>
            public override void Reverse() { reversed = !reversed; ClearTriangulation(); }
            /// <summary>
            /// Equal bounds give null; otherwise the interval is a view on this curve.
            /// </summary>
            public override ICurve2D Trim(double from, double to) { return from == to ? null : new Curve2DInterval(this,from,to); }
            /// <summary>
            /// Splitting at or beyond an end returns a single copy.
            /// </summary>
            public override ICurve2D[] Split(double p) { return p <= 0 || p >= 1 ? new ICurve2D[] { Clone() } : new ICurve2D[] { Trim(0,p), Trim(p,1) }; }
            /// <summary>
            /// The clone keeps the new map composed over the existing one.
            /// </summary>
            public override ICurve2D GetModified(ModOp2D m) { var r = (RightPCurve)Clone(); r.transform = m*transform; return r; }
            public override void Move(double x, double y) { transform = ModOp2D.Translate(x,y)*transform; ClearTriangulation(); }
            void ISerializable.GetObjectData(SerializationInfo info, StreamingContext context) {
                base.GetObjectData(info, context);
                info.AddValue("Curve", curve);
                info.AddValue("Axis", axis);
                info.AddValue("Origin", origin);
                info.AddValue("Span", span);
                info.AddValue("U", u);
                info.AddValue("Reversed", reversed);
                info.AddValue("Transform", transform);
            }
        }
    }
}
