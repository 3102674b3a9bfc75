/*
 * Simplifies a flat 2D drawing and returns what to put in its place. Input is either a single
 * planar face or curves that lie in one common plane. Each curve is projected into that plane and
 * broken into attributed segments. The segments are cleaned of duplicates, joined into chains, and
 * checked for intersections and nesting. Small holes are then dropped, and the remaining chains
 * are merged and smoothed. A final validation must keep the nesting unchanged before the result is
 * rebuilt as a planar face or as curves and paths. All heavy loops call a shared check delegate
 * that cancels the work or enforces a time limit.
 */
using RalveLin.Attribute;
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Shapes;

namespace RalveLin.Analysis;

/// <summary>2次元線図に含まれる冗長な頂点・重複要素・短い稜・微小な内外ループを整理する。</summary>
public static class AnalysisSimplify2D
{
    /// <summary>
    /// One elementary curve in plane coordinates, together with the object whose attributes it
    /// carries.
    /// </summary>
    private sealed class Segment
    {
        public ICurve2D Curve;
        public IGeoObject Source;
        /// <summary>
        /// The top-level input object the curve came from; a rebuilt path copies its attributes
        /// from this.
        /// </summary>
        public IGeoObject Root;
        /// <summary>
        /// Start and end points of every original piece merged into this curve, in chain order;
        /// Clean measures the tolerance against these, so repeated merges cannot drift away from
        /// the input.
        /// </summary>
        public List<GeoPoint2D> OriginalPoints;
        public Segment(ICurve2D curve, IGeoObject source)
        { Curve = curve; Source = source; Root = source; OriginalPoints = new List<GeoPoint2D> { curve.StartPoint, curve.EndPoint }; }
    }
    /// <summary>
    /// An ordered run of segments in which each end meets the next start; Parent is the index of
    /// the smallest closed chain that encloses it, or -1 if none does.
    /// </summary>
    private sealed class Chain
    {
        public List<Segment> Segments = new();
        public bool Closed;
        public bool Removed;
        public int Parent = -1;
        public Border Border() => new(Segments.Select(s => s.Curve.Clone() as ICurve2D).ToArray());
    }

    private const double Eps = 1e-6;
    private static double Distance(GeoPoint2D a, GeoPoint2D b) => (a - b).Length;
    private static bool Near(GeoPoint2D a, GeoPoint2D b) => Distance(a, b) <= Eps;
    private static double Dot(GeoVector2D a, GeoVector2D b) => a.x * b.x + a.y * b.y;
    /// <summary>
    /// True when the vectors point the same way: the dot product is positive and the cross product
    /// is at most Eps times the product of their lengths.
    /// </summary>
    private static bool SameDirection(GeoVector2D a, GeoVector2D b) => Dot(a, b) > 0 && Math.Abs(a.x * b.y - a.y * b.x) <= Eps * a.Length * b.Length;
    /// <summary>
    /// Recursively expands Path2D and Polyline2D into their sub-curves and yields a cloned segment
    /// for each leaf, all tied to the same source.
    /// </summary>
    private static IEnumerable<Segment> Flatten(ICurve2D curve, IGeoObject source)
    {
        ICurve2D[]? parts = curve is Path2D path ? path.SubCurves : curve is Polyline2D poly ? poly.GetSubCurves() : null;
        if (parts == null) { yield return new Segment(curve.Clone(), source); yield break; }
        foreach (ICurve2D part in parts)
            foreach (Segment s in Flatten(part, source)) yield return s;
    }
    /// <summary>
    /// Clones an object and copies attributes onto the clone, recursing into path sub-curves when
    /// both have the same curve count.
    /// </summary>
    public static IGeoObject CopySource(IGeoObject source)
    {
        void Restore(IGeoObject original, IGeoObject target)
        {
            target.CopyAttributes(original);
            if (original is Path op && target is Path tp && op.CurveCount == tp.CurveCount)
                for (int j = 0; j < op.CurveCount; j++) Restore(op.Curve(j), tp.Curve(j));
        }
        IGeoObject copy = source.Clone(); Restore(source, copy); return copy;
    }
    /// <summary>
    /// Yields plane segments for an object; each nested path level passes its own attribute-filled
    /// copy down, so a child with no layer, color, width or pattern gets the nearest ancestor's
    /// value.
    /// </summary>
    private static IEnumerable<Segment> FlattenObject(IGeoObject source, IGeoObject root, IGeoObject? inherited, Plane plane)
    {
        IGeoObject attributes = CopySource(source);
        if (inherited != null)
        {
            if (attributes.Layer == null) attributes.Layer = inherited.Layer;
            // A missing color, or one marked as coming from the parent, is replaced by the
            // inherited color.
            if (attributes is IColorDef color && (color.ColorDef == null || color.ColorDef.Source == ColorDef.ColorSource.fromParent)) color.SetTopLevel((inherited as IColorDef)?.ColorDef);
            if (attributes is ILineWidth width && width.LineWidth == null) width.LineWidth = (inherited as ILineWidth)?.LineWidth;
            if (attributes is ILinePattern pattern && pattern.LinePattern == null) pattern.LinePattern = (inherited as ILinePattern)?.LinePattern;
        }
        if (source is Path path) { for (int j = 0; j < path.CurveCount; j++) foreach (Segment s in FlattenObject(path.Curve(j), root, attributes, plane)) yield return s; yield break; }
        // Leaf curves are projected into the common plane; Root is set to the top-level input so
        // its attributes are used when rebuilding.
        foreach (Segment s in Flatten(((ICurve)source).GetProjectedCurve(plane), attributes)) { s.Root = root; yield return s; }
    }
    /// <summary>
    /// Colors match when they are the same instance, or when both are unnamed and have equal source
    /// and color value.
    /// </summary>
    private static bool SameColor(ColorDef? a, ColorDef? b) => ReferenceEquals(a, b) || (a != null && b != null && string.IsNullOrEmpty(a.Name) && string.IsNullOrEmpty(b.Name) && a.Source == b.Source && a.Color == b.Color);
    private static bool SameAttributes(Segment a, Segment b)
    {
        return a.Source.Layer == b.Source.Layer && SameColor((a.Source as IColorDef)?.ColorDef, (b.Source as IColorDef)?.ColorDef) && (a.Source as ILineWidth)?.LineWidth == (b.Source as ILineWidth)?.LineWidth && (a.Source as ILinePattern)?.LinePattern == (b.Source as ILinePattern)?.LinePattern;
    }
    /// <summary>同じ位置・長さの重複だけを判定する。</summary>
    private static bool Duplicate(Segment a, Segment b)
    {
        // Only lines and circles or arcs can be duplicates, and only when their attributes match.
        if (!SameAttributes(a, b) || (!(a.Curve is Line2D) && !(a.Curve is Circle2D))) return false;
        // Full circles (not arcs) match on center and radius alone, whatever their start point.
        if (a.Curve is Circle2D ac && a.Curve is not Arc2D && b.Curve is Circle2D bc && b.Curve is not Arc2D)
            return Near(ac.Center, bc.Center) && Math.Abs(ac.Radius - bc.Radius) <= Eps;
        if (a.Curve.GetType() != b.Curve.GetType() || Math.Abs(a.Curve.Length - b.Curve.Length) > Eps) return false;
        // The curves may run in opposite directions; if so, b is sampled with reversed parameters
        // below.
        bool rev = Near(a.Curve.StartPoint, b.Curve.EndPoint) && Near(a.Curve.EndPoint, b.Curve.StartPoint);
        if (!rev && (!Near(a.Curve.StartPoint, b.Curve.StartPoint) || !Near(a.Curve.EndPoint, b.Curve.EndPoint))) return false;
        // Five samples at t = 0, 0.25, 0.5, 0.75, 1 must coincide within Eps, so arcs with the
        // same ends but a different bulge are kept.
        for (int i = 0; i <= 4; i++)
        {
            double t = i / 4.0;
            if (!Near(a.Curve.PointAt(t), b.Curve.PointAt(rev ? 1 - t : t))) return false;
        }
        return true;
    }
    /// <summary>
    /// Greedily builds chains. Each chain starts from the first unused segment, grows forward from
    /// its end, then backward from its start, and stops when it closes or no neighbour remains.
    /// </summary>
    private static List<Chain> Connect(List<Segment> input, Action check)
    {
        List<Segment> rest = new(input); List<Chain> result = new();
        while (rest.Count > 0)
        {
            check();
            Chain chain = new(); chain.Segments.Add(rest[0]); rest.RemoveAt(0);
            for (int direction = 0; direction < 2; direction++)
            {
                // A chain that has already closed, for example a single full circle, does not
                // grow.
                while (!Near(chain.Segments[0].Curve.StartPoint, chain.Segments[^1].Curve.EndPoint))
                {
                    check();
                    GeoPoint2D end = direction == 0 ? chain.Segments[^1].Curve.EndPoint : chain.Segments[0].Curve.StartPoint;
                    // Taking two candidates is enough to tell that a joint is ambiguous.
                    Segment[] next = rest.Where(s => Near(end, s.Curve.StartPoint) || Near(end, s.Curve.EndPoint)).Take(2).ToArray();
                    if (next.Length > 1) throw new ArgumentException("輪郭の接続位置に分岐または重複があります。対象の輪郭だけを選択してください。");
                    if (next.Length == 0) break;
                    Segment s = next[0]; rest.Remove(s);
                    if (direction == 0)
                    {
                        // Segments are flipped so that each one's start meets the chain end;
                        // OriginalPoints is flipped with it to keep the order Clean relies on.
                        if (!Near(end, s.Curve.StartPoint)) { s.Curve.Reverse(); s.OriginalPoints.Reverse(); }
                        chain.Segments.Add(s);
                    } else
                    {
                        if (!Near(end, s.Curve.EndPoint)) { s.Curve.Reverse(); s.OriginalPoints.Reverse(); }
                        chain.Segments.Insert(0, s);
                    }
                }
            }
            chain.Closed = Near(chain.Segments[0].Curve.StartPoint, chain.Segments[^1].Curve.EndPoint);
            result.Add(chain);
        }
        return result;
    }
    /// <summary>
    /// The first pass checks each live chain for joints, positive area when closed, and
    /// self-intersection. The second pass rejects contact between chains and finds parents. Removed
    /// chains get no border, so they neither take part nor act as parents.
    /// </summary>
    private static void Validate(List<Chain> chains, Action check, bool checkParents)
    {
        Border?[] borders = new Border?[chains.Count];
        for (int i = 0; i < chains.Count; i++)
        {
            check(); Chain c = chains[i]; if (c.Removed) continue;
            for (int j = 1; j < c.Segments.Count; j++) if (!Near(c.Segments[j - 1].Curve.EndPoint, c.Segments[j].Curve.StartPoint)) throw new ArgumentException("輪郭の接続を保てませんでした。許容値を小さくしてください。");
            Border b = c.Border();
            if (c.Closed && (!b.IsClosed || b.Area <= 1e-12)) throw new ArgumentException("閉じた輪郭の面積を保てませんでした。");
            if (b.GetSelfIntersection(Eps).Length != 0) throw new ArgumentException("輪郭が自己交差します。単純化の寸法を小さくするか対象を分けてください。");
            borders[i] = b;
        }
        for (int i = 0; i < chains.Count; i++)
        {
            if (borders[i] == null) continue;
            int parent = -1; double parentArea = double.MaxValue;
            for (int j = 0; j < chains.Count; j++)
            {
                check();
                if (i == j || borders[j] == null) continue;
                // The i < j test checks each pair only once.
                if (i < j && borders[i]!.GetIntersectionPoints(borders[j], Eps).Length != 0) throw new ArgumentException("輪郭同士が交差または接触しています。対象を分けるか、単純化の寸法を小さくしてください。");
                // 単純化後も元の図形の入れ子関係を保つ。重なる候補のうち最も小さい外周を親とする。
                if (chains[i].Closed && chains[j].Closed && borders[j]!.Area > borders[i]!.Area && borders[j]!.Area < parentArea
                    && borders[j]!.GetPosition(chains[i].Segments[0].Curve.StartPoint) == SideType.inside) { parent = j; parentArea = borders[j]!.Area; }
            }
            // In the second call the nesting found before simplification must be reproduced
            // exactly.
            if (checkParents && parent != chains[i].Parent) throw new ArgumentException("単純化によって穴と外周の関係が変わるため、適用できません。寸法を小さくしてください。");
            if (!checkParents) chains[i].Parent = parent;
        }
    }
    /// <summary>
    /// Merges neighbouring collinear lines that have the same attributes and returns how many
    /// merges it made. After each merge the scan restarts from the beginning.
    /// </summary>
    private static int Clean(Chain chain, double tolerance, Action check)
    {
        int count = 0;
        List<Segment> segments = chain.Segments;
        bool changed;
        do
        {
            changed = false;
            // Closed chains also test the wrap-around pair (last, first); open chains do not.
            for (int i = 0; i < (chain.Closed ? segments.Count : segments.Count - 1); i++)
            {
                check();
                // Closed chains keep at least three segments and open chains at least one.
                if (segments.Count <= (chain.Closed ? 3 : 1)) break;
                int next = (i + 1) % segments.Count;
                Segment first = segments[i], second = segments[next];
                if (first.Curve is not Line2D l1 || second.Curve is not Line2D l2 || !SameAttributes(first, second)) continue;
                // A pair that returns to its own start would merge into a zero-length line, so it
                // is skipped.
                GeoVector2D d = l2.EndPoint - l1.StartPoint; if (d.Length <= Eps) continue;
                Line2D merged = new(l1.StartPoint, l2.EndPoint);
                List<GeoPoint2D> points = first.OriginalPoints.Concat(second.OriginalPoints).ToList();
                // Example: (0,0)-(1,0.001) and (1,0.001)-(2,0) merge into (0,0)-(2,0). The points
                // have t = 0, 0.5, 0.5, 1 and lie at most 0.001 from the line, so the merge is
                // accepted when the tolerance is at least 0.001.
                double previous = -1e-6; bool ok = true;
                foreach (GeoPoint2D p in points)
                {
                    double t = Dot(p - merged.StartPoint, d) / Dot(d, d);
                    // Every original point must lie within tolerance, and the points must not step
                    // backward along the line by more than Eps.
                    if (merged.MinDistance(p) > tolerance || t + Eps < previous) { ok = false; break; }
                    previous = t;
                }
                if (!ok) continue;
                first.Curve = merged; first.OriginalPoints = points; segments.RemoveAt(next); count++; changed = true; break;
            }
        } while (changed);
        return count;
    }
    /// <summary>
    /// Only for closed chains. Removes small notches on a straight edge and replaces small chamfers
    /// or tangent fillets with a sharp corner. Returns the number of edits and restarts after each
    /// one.
    /// </summary>
    private static int Details(Chain chain, double size, Action check)
    {
        if (!chain.Closed) return 0;
        int count = 0; List<Segment> segments = chain.Segments;
        bool changed;
        do
        {
            changed = false;
            for (int start = 0; start < segments.Count; start++)
            {
                check(); if (segments.Count < 4) break;
                // The chain is rotated so that every segment is tried as the leading long line
                // seq[0].
                List<Segment> seq = segments.Skip(start).Concat(segments.Take(start)).ToList();
                if (seq[0].Curve is not Line2D l0 || l0.Length <= size) continue;
                // Looks up to nine segments ahead, but never at the segment just before seq[0].
                for (int index = 2; index < Math.Min(seq.Count - 1, 10); index++)
                {
                    check(); if (seq[index].Curve is not Line2D l2 || l2.Length <= size) continue;
                    Segment[] between = seq.Skip(1).Take(index - 1).ToArray();
                    if (between.Any(s => s.Curve is not Line2D && s.Curve is not Arc2D)) continue;
                    BoundingRect extent = BoundingRect.EmptyBoundingRect;
                    foreach (Segment s in between) extent.MinMax(s.Curve.GetExtent());
                    // The segments in between must fit in a box whose diagonal is at most twice
                    // the feature size.
                    if (Math.Sqrt(extent.Width * extent.Width + extent.Height * extent.Height) > 2 * size) continue;
                    // Notch case: the far line continues the leading line in the same direction.
                    if (SameAttributes(seq[0], seq[index]) && SameDirection(l0.StartDirection, l2.StartDirection) && l0.Distance(l2.StartPoint) <= Eps && l0.Distance(l2.EndPoint) <= Eps)
                    {
                        Line2D bridge = new(l0.EndPoint, l2.StartPoint);
                        // Example: size 1, lead (0,0)-(5,0), notch up to height 0.5, far line
                        // (5.8,0)-(10,0). The bridge has length 0.8 and the box corners lie within
                        // 0.5 of it, so everything becomes (0,0)-(10,0).
                        if (bridge.Length <= Eps || bridge.Length > size || Dot(bridge.StartDirection, l0.StartDirection) <= 0) continue;
                        GeoPoint2D[] ends = { new(extent.Left, extent.Bottom), new(extent.Left, extent.Top), new(extent.Right, extent.Bottom), new(extent.Right, extent.Top) };
                        if (ends.Any(p => bridge.MinDistance(p) > size)) continue;
                        seq[0] = new Segment(new Line2D(l0.StartPoint, l2.EndPoint), seq[0].Source) { Root = seq[0].Root };
                        seq.RemoveRange(1, index); segments.Clear(); segments.AddRange(seq); changed = true; count++; break;
                    }
                    // Corner case with exactly one segment between: a line of at most size, or an
                    // arc of radius at most size tangent to both. The two lines are extended to
                    // meet at ip, which must lie within size of both cut ends and ahead of the
                    // leading line's start.
                    if (index == 2 && Geometry.IntersectLL(l0.StartPoint, l0.EndPoint, l2.StartPoint, l2.EndPoint, out GeoPoint2D ip)
                        && !(Distance(ip, l0.EndPoint) > size) && !(Distance(ip, l2.StartPoint) > size)
                        && !(Dot(ip - l0.StartPoint, l0.StartDirection) <= Eps) && !(Dot(l2.EndPoint - ip, l2.StartDirection) <= Eps)
                        && (between[0].Curve is not Arc2D a1 || a1.Radius <= size && SameDirection(l0.EndDirection, a1.StartDirection) && SameDirection(a1.EndDirection, l2.StartDirection))
                        && (between[0].Curve is not Line2D l1 || l1.Length <= size))
                    {
                        // Example: (0,0)-(9,0), chamfer to (10,1), then (10,1)-(10,10) with size 2
                        // gives ip = (10,0). The corner becomes (0,0)-(10,0) and (10,0)-(10,10).
                        seq[0] = new Segment(new Line2D(l0.StartPoint, ip), seq[0].Source) { Root = seq[0].Root };
                        seq[2] = new Segment(new Line2D(ip, l2.EndPoint), seq[2].Source) { Root = seq[2].Root };
                        seq.RemoveAt(1); segments.Clear(); segments.AddRange(seq); changed = true; count++; break;
                    }
                }
                if (changed) break;
            }
        } while (changed);
        return count;
    }
    public static AnalysisSimplify2DResult Prepare(IGeoObject[] input, AnalysisSimplify2DSettings settings, System.Threading.CancellationToken token = default)
    {
        if (input == null || input.Length == 0) throw new ArgumentException("CADで単純化する2次元の輪郭または平面の面を選択してください。");
        if (!double.IsFinite(settings.Tolerance) || settings.Tolerance < Eps || !double.IsFinite(settings.FeatureSize) || settings.FeatureSize < Eps) throw new ArgumentException("許容差と省略する寸法は正の値で指定してください。");
        System.Diagnostics.Stopwatch watch = System.Diagnostics.Stopwatch.StartNew();
        // Called in every loop; it cancels through the token or gives up after 20 seconds of total
        // run time.
        void Check() { token.ThrowIfCancellationRequested(); if (watch.Elapsed.TotalSeconds > 20) throw new TimeoutException("処理を中止しました。輪郭を分けて選択してください（制限時間20秒）。"); }
        AnalysisSimplify2DResult result = new();
        List<Segment> segments = new();
        Plane plane;
        // 平面ソリッドは平面+外周パスへ分解せず、面そのものから同じ平面形を取得する。
        if (input.Length == 1 && input[0] is Face face && face.Surface is PlaneSurface surface)
        {
            plane = surface.Plane;
            // Face boundary curves are lifted to 3D through the surface and projected back, all
            // using the face as source and root.
            foreach (ICurve2D curve in face.Area.Segments) segments.AddRange(Flatten(face.Surface.Make3dCurve(curve).GetProjectedCurve(plane), face));
        } else
        {
            if (input.Any(o => o is not ICurve)) throw new ArgumentException("2次元は線分・円弧・ポリライン等の輪郭、または単独の平面の面に対応します。ソリッドには3次元の削除を使ってください。");
            ICurve[] curves = input.Cast<ICurve>().ToArray();
            if (!Curves.GetCommonPlane(curves, out plane)) throw new ArgumentException("同じ平面上の輪郭を選択してください。");
            foreach (IGeoObject o in input) segments.AddRange(FlattenObject(o, o, null, plane));
        }
        // Limits the size of the input, since duplicate removal and the search for connections
        // compare segments pairwise.
        if (segments.Count > 6000) throw new ArgumentException("1回に整理する線・円弧は6000個までです。対象を分けてください。");
        result.Before = segments.Select(s => s.Curve.Clone() as ICurve2D).ToArray();
        if (settings.CleanLines)
        {
            // Walks backwards so that a removal does not shift unvisited indices, and only the
            // earliest of a set of duplicates survives.
            for (int i = segments.Count - 1; i >= 0; i--)
            {
                Check();
                if (segments[i].Curve.Length <= Eps || segments.Take(i).Any(s => Duplicate(s, segments[i]))) { segments.RemoveAt(i); result.RemovedDuplicates++; }
            }
        }
        if (segments.Count == 0) throw new ArgumentException("有効な輪郭がありません。");
        List<Chain> chains = Connect(segments, Check);
        // Records the original nesting, which the second validation compares against.
        Validate(chains, Check, false);
        if (settings.RemoveSmallHoles)
        {
            for (int i = 0; i < chains.Count; i++)
            {
                Check(); Chain chain = chains[i];
                if (chain.Closed)
                {
                    // 穴は入れ子の深さが奇数の内周。面積や外接幅が小さいだけの内周を一般の穴として消さない。
                    int depth = 0; int parent = chain.Parent;
                    // Counts nesting depth by following parents; holes have odd depth.
                    while (parent >= 0) { depth++; parent = chains[parent].Parent; }
                    BoundingRect extent = chain.Border().Extent;
                    // Only holes with no chain nested inside them are removed, so no surviving
                    // chain loses its parent.
                    if (depth % 2 == 1 && Math.Max(extent.Width, extent.Height) <= settings.FeatureSize && !chains.Any(c => c.Parent == i))
                    {
                        chain.Removed = true; result.RemovedHoles++;
                    }
                }
            }
        }
        foreach (Chain chain in chains.Where(c => !c.Removed))
        {
            if (settings.CleanLines) result.RemovedVertices += Clean(chain, settings.Tolerance, Check);
            if (settings.RemoveSmallDetails) result.RemovedDetails += Details(chain, settings.FeatureSize, Check);
        }
        // Rejects results in which simplification created contact, self-intersection or a change
        // in nesting.
        Validate(chains, Check, true);
        result.After = chains.Where(c => !c.Removed).SelectMany(c => c.Segments.Select(s => s.Curve.Clone() as ICurve2D)).ToArray();
        Chain[] live = chains.Where(c => !c.Removed).ToArray();
        Chain[] outers = live.Where(c => c.Parent == -1).ToArray();
        // A face is built only when every live chain is closed, there is exactly one outer chain,
        // and every other chain is its direct hole; islands inside holes prevent this.
        if (live.All(c => c.Closed) && outers.Length == 1 && live.All(c => c.Parent == -1 || chains[c.Parent] == outers[0]))
        {
            SimpleShape shape = new(outers[0].Border(), live.Where(c => c.Parent >= 0).Select(c => c.Border()).ToArray());
            result.PlanarRegion = Face.MakeFace(new PlaneSurface(plane), shape);
            result.PlanarRegion.CopyAttributes(input[0]);
        }
        // A face input is always replaced by the rebuilt face and never by loose curves.
        if (input.Length == 1 && input[0] is Face)
        {
            // 平面の面は平面ソリッドのまま置き換え、3Dソリッドとして残す。
            if (result.PlanarRegion == null) throw new ArgumentException("平面の面を再構築できませんでした。");
            result.Replacements = new IGeoObject[] { result.PlanarRegion };
            return result;
        }
        List<IGeoObject> replacements = new();
        foreach (Chain chain in live)
        {
            // Each segment becomes a plane curve object with its own segment's attributes.
            ICurve[] parts = chain.Segments.Select(s => { IGeoObject o = s.Curve.MakeGeoObject(plane); o.CopyAttributes(s.Source); return (ICurve)o; }).ToArray();
            if (parts.Length == 1) replacements.Add((IGeoObject)parts[0]); else
            {
                // A multi-segment chain becomes one path, taking its attributes from the top-level
                // object of the first segment.
                Path path = Path.Construct(); path.CopyAttributes(chain.Segments[0].Root);
                if (!path.Set(parts)) throw new ArgumentException("整理後の輪郭を接続できませんでした。");
                replacements.Add(path);
            }
        }
        result.Replacements = replacements.ToArray();
        return result;
    }

    /// <summary>解析用の平面領域（穴を含む）を作成する。</summary>
    public static Face CreatePlanarRegion(IGeoObject[] curves, System.Threading.CancellationToken token = default)
    {
        // Runs the full preparation with line cleaning turned off and returns only the face; input
        // that does not form one outer loop with direct holes raises an error.
        AnalysisSimplify2DResult result = Prepare(curves, new AnalysisSimplify2DSettings { CleanLines = false }, token);
        return result.PlanarRegion ?? throw new ArgumentException("外周が1個の閉じた平面輪郭を選択してください。穴がある場合は外周と穴を一緒に選択します。離れた領域や穴の中の島は、別々に解析してください。");
    }

}
