/*
 * Builds center lines in a layout's paper space that stay tied to model curves seen in one drawing
 * view: either a horizontal and vertical pair through a projected ellipse, or one line midway
 * between two parallel projected lines. Create computes the paper geometry with TryGeometry, tags
 * each new line with an encoded AssociativeCenterLineData record under a fixed user-data key, and
 * refers to the sources by edge or silhouette drawing ids. Update later decodes that record,
 * resolves the ids back to curves and recomputes the endpoints. TryMatchPoint and TryResolvePoint
 * let dimension anchors snap to such a line, and later find it again, by record Id and line
 * parameter.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Globalization;
using ACadSharp;
using RalveLin.GeoObject;
using RalveLin.Attribute;
using Svg;
using System.Drawing.Drawing2D;
using System.Drawing;
using System.Collections.Concurrent;

namespace RalveLin
{
    /// <summary>
    /// Persisted link between one center line and its sources; Second stays Guid.Empty for the
    /// single-ellipse form, where Axis selects the horizontal (0) or vertical (1) line.
    /// </summary>
    internal sealed class AssociativeCenterLineData
    {
        internal Guid Id, ViewId, First, Second;
        internal int Axis;
        /// <summary>
        /// Extension is in paper units and is added beyond the source extent at each end.
        /// </summary>
        internal double Extension = 3.0;
        internal const string Key = "RalveLin.Layout.CenterLine.v1";
        /// <summary>
        /// Six fields in a fixed order separated by '|'; the extension uses round-trip invariant
        /// formatting so Read gets the same double back under any culture.
        /// </summary>
        internal string Encode() => string.Join("|", Id, ViewId, First, Second, Axis, Extension.ToString("R", CultureInfo.InvariantCulture));
        internal static AssociativeCenterLineData? Read(IGeoObject? obj)
        {
            string? s = obj?.UserData?.GetData(Key) as string; if (s == null) return null;
            string[] p = s.Split('|');
            // A wrong field count, unparsable Guid, axis outside 0..1, or non-finite or negative
            // extension yields null rather than an exception.
            if (p.Length != 6 || !Guid.TryParse(p[0], out Guid id) || !Guid.TryParse(p[1], out Guid view)
                || !Guid.TryParse(p[2], out Guid first) || !Guid.TryParse(p[3], out Guid second)
                || !int.TryParse(p[4], out int axis) || axis < 0 || axis > 1
                || !double.TryParse(p[5], NumberStyles.Float, CultureInfo.InvariantCulture, out double extension) || !double.IsFinite(extension) || extension < 0)
                return null;
            // Second may be empty, but a record without its own id, view or first curve is
            // rejected.
            return id == Guid.Empty || view == Guid.Empty || first == Guid.Empty ? null : new AssociativeCenterLineData { Id = id, ViewId = view, First = first, Second = second, Axis = axis, Extension = extension };
        }
    }
    internal static class AssociativeCenterLineSupport
    {
        /// <summary>
        /// Accepts a plain Ellipse or a SurfaceCurve that can supply one; the out value is null
        /// when neither applies.
        /// </summary>
        internal static bool TryEllipse(ICurve curve, out Ellipse ellipse)
        {
            ellipse = (curve as Ellipse)!;
            return ellipse != null || (curve is SurfaceCurve s && s.TryGetCenterLineEllipse(out ellipse));
        }
        internal static bool TryLine(ICurve curve, out Line line)
        {
            line = (curve as Line)!;
            return line != null || (curve is SurfaceCurve s && s.TryGetCenterLineLine(out line));
        }
        /// <summary>
        /// Gets the projected 2D segment of a curve; for an ellipse whose plane is seen edge-on,
        /// the segment covers only the swept arc. Any exception during projection counts as
        /// failure.
        /// </summary>
        internal static bool TryProjectedLine(ICurve curve, Plane plane, out Curve2D.Line2D? line)
        {
            line = null;
            if (curve == null) return false;
            try
            {
                if (TryLine(curve, out Line source)) line = source.GetProjectedCurve(plane) as Curve2D.Line2D;
                else if (TryEllipse(curve, out Ellipse ellipse))
                {
                    line = ellipse.GetProjectedCurve(plane) as Curve2D.Line2D;
                    if (line == null) return false;
                    GeoPoint2D c = plane.Project(ellipse.Center);
                    // Projected semi-axis offsets from the center; the longer one gives the
                    // direction of the flattened ellipse.
                    GeoVector2D major = plane.Project(ellipse.Center + ellipse.MajorAxis) - c, minor = plane.Project(ellipse.Center + ellipse.MinorAxis) - c;
                    GeoVector2D dir = major.Length >= minor.Length ? major : minor;
                    if (dir.Length < Precision.eps) return false;
                    dir.Norm();
                    // The position along dir of the point at parameter t is a·cos t + b·sin t, so
                    // the arc's extent is the range of this function over [t0, t1].
                    double a = major * dir, b = minor * dir;
                    double Value(double t) => a * Math.Cos(t) + b * Math.Sin(t);
                    double t0 = ellipse.StartParameter, t1 = t0 + ellipse.SweepParameter;
                    double lo = Math.Min(Value(t0), Value(t1)), hi = Math.Max(Value(t0), Value(t1));
                    double from = Math.Min(t0, t1), to = Math.Max(t0, t1);
                    // Interior extremes of a·cos t + b·sin t lie at phase and phase + π; each is
                    // shifted to its first copy at or after from and kept only if it falls within
                    // the arc. Example: a = 1, b = 0 over [0, π/2] gives endpoint values 1 and 0,
                    // t = 0 adds 1, t = π lies past π/2, so the segment runs from c to c + dir.
                    double period = 2 * Math.PI, phase = Math.Atan2(b, a);
                    for (int k = 0; k < 2; ++k)
                    {
                        double t = phase + k * Math.PI;
                        t += Math.Ceiling((from - t) / period) * period;
                        if (t <= to + 1e-12) { double v = Value(t); lo = Math.Min(lo, v); hi = Math.Max(hi, v); }
                    }
                    line = new Curve2D.Line2D(c + lo * dir, c + hi * dir);
                }
                else line = curve.GetProjectedCurve(plane) as Curve2D.Line2D;
                return line != null && line.Length > Precision.eps;
            }
            catch { return false; }
        }
        internal static IEnumerable<Line> Lines(Model? model)
        {
            if (model == null) yield break;
            foreach (IGeoObject root in model) foreach (Line line in Lines(root)) yield return line;
        }
        /// <summary>
        /// Recurses through children and yields only lines whose user data decodes as a center-line
        /// record, so callers can use Read(...)! on the results.
        /// </summary>
        static IEnumerable<Line> Lines(IGeoObject? obj)
        {
            if (obj is Line line) { if (AssociativeCenterLineData.Read(line) != null) yield return line; yield break; }
            if (obj == null || !obj.HasChildren()) yield break;
            for (int i = 0; i < obj.NumChildren; ++i) foreach (Line l in Lines(obj.Child(i))) yield return l;
        }
        /// <summary>
        /// Prefers the drawing id of an owning Edge, created if needed; otherwise a silhouette
        /// curve's id, else Guid.Empty, which Create treats as failure.
        /// </summary>
        internal static Guid CurveId(IGeoObject? curve)
        {
            if (curve?.Owner is Edge edge) return edge.EnsureDrawingId();
            return DrawingSilhouetteCurve.TryGet(curve, out DrawingSilhouetteCurve? sil) ? sil!.GetDrawingId(true) : Guid.Empty;
        }
        /// <summary>
        /// Edge ids are looked up in the given map first; silhouette ids are found by scanning the
        /// patch's current silhouettes.
        /// </summary>
        internal static ICurve? ResolveCurve(LayoutPatch patch, Guid id, IReadOnlyDictionary<Guid, Edge> edges)
        {
            if (edges.TryGetValue(id, out Edge? edge)) return edge.Curve3D;
            foreach (DrawingSilhouetteCurve sil in patch.GetDrawingSilhouettes()) if (sil.GetDrawingId(false) == id) return sil.Curve;
            return null;
        }
        /// <summary>
        /// Computes paper-space endpoints for a non-perspective projection with non-zero scale; the
        /// single-curve form needs an ellipse, and the two-curve form needs two parallel projected
        /// lines.
        /// </summary>
        internal static bool TryGeometry(LayoutPatch patch, ICurve first, ICurve? second, int axis, double extension, out GeoPoint start, out GeoPoint end)
        {
            start = end = GeoPoint.Origin; if (patch?.Projection == null || first == null || patch.Projection.IsPerspective) return false;
            Projection projection = patch.Projection; projection.GetPlacement(out double scale, out double x, out double y);
            if (Math.Abs(scale) < Precision.eps || !double.IsFinite(extension) || extension < 0) return false;
            // Maps unscaled projection coordinates onto the sheet at z = 0 using the view's scale
            // and offset.
            GeoPoint Paper(GeoPoint2D p) => new GeoPoint(p.x * scale + x, p.y * scale + y, 0);
            if (second == null)
            {
                if (!TryEllipse(first, out Ellipse? ellipse)) return false;
                GeoPoint2D c = projection.ProjectUnscaled(ellipse!.Center); GeoVector2D ex = projection.ProjectUnscaled(ellipse.Center + ellipse.MajorAxis) - c, ey = projection.ProjectUnscaled(ellipse.Center + ellipse.MinorAxis) - c;
                // Half-extent of the projected ellipse along paper x (axis 0) or y (axis 1), taken
                // from its two conjugate semi-axes. Example: a circle of radius 5 seen face-on at
                // scale 2 gives e = 10, so with extension 3 the line is 26 long.
                double ax = axis == 0 ? ex.x : ex.y, ay = axis == 0 ? ey.x : ey.y, e = Math.Sqrt(ax * ax + ay * ay) * Math.Abs(scale);
                if (e < Precision.eps) return false;
                GeoVector direction = axis == 0 ? GeoVector.XAxis : GeoVector.YAxis;
                start = Paper(c) - (e + extension) * direction; end = Paper(c) + (e + extension) * direction; return true;
            }
            if (!TryProjectedLine(first, projection.ProjectionPlane, out Curve2D.Line2D? a) || !TryProjectedLine(second, projection.ProjectionPlane, out Curve2D.Line2D? b)) return false;
            GeoVector2D u = a!.EndPoint - a.StartPoint, v = b!.EndPoint - b.StartPoint;
            if (u.Length < Precision.eps || v.Length < Precision.eps) return false;
            // The projected lines count as parallel only if the cross product of their unit
            // directions is at most 1e-7.
            u.Norm(); v.Norm(); if (Math.Abs(u.x * v.y - u.y * v.x) > 1e-7) return false;
            GeoPoint2D origin = a.StartPoint;
            double Along(GeoPoint2D p)
            {
                GeoVector2D w = p - origin; return w.x * u.x + w.y * u.y;
            }
            double Side(GeoPoint2D p)
            {
                GeoVector2D w = p - origin; return -w.x * u.y + w.y * u.x;
            }
            double sb = Side(b.StartPoint);
            // Lines less than 1e-6 apart on paper have no distinct center between them.
            if (Math.Abs(sb * scale) < 1e-6) return false;
            double min = Math.Min(Math.Min(Along(a.StartPoint), Along(a.EndPoint)), Math.Min(Along(b.StartPoint), Along(b.EndPoint)));
            double max = Math.Max(Math.Max(Along(a.StartPoint), Along(a.EndPoint)), Math.Max(Along(b.StartPoint), Along(b.EndPoint)));
            // The center line runs halfway between the two lines and covers the union of their
            // extents along u; extension is divided by the scale because these coordinates are
            // still unscaled.
            GeoPoint2D lateral = origin + (sb * 0.5) * new GeoVector2D(-u.y, u.x);
            start = Paper(lateral + (min - extension / Math.Abs(scale)) * u);
            end = Paper(lateral + (max + extension / Math.Abs(scale)) * u);
            return (start | end) > Precision.eps;
        }
        /// <summary>
        /// Returns two lines (horizontal, then vertical) for one ellipse, or one line for two
        /// curves; if any step fails, the result is empty rather than partial.
        /// </summary>
        internal static Line[] Create(LayoutPatch patch, IGeoObject first, IGeoObject? second, double extension)
        {
            if (first is not ICurve a || (second != null && second is not ICurve)) return Array.Empty<Line>();
            List<Line> result = new List<Line>();
            for (int axis = 0; axis < (second == null ? 2 : 1); ++axis)
            {
                if (!TryGeometry(patch, a, second as ICurve, axis, extension, out GeoPoint s, out GeoPoint e)) return Array.Empty<Line>();
                AssociativeCenterLineData data = new AssociativeCenterLineData { Id = Guid.NewGuid(), ViewId = patch.DrawingViewId, First = CurveId(first), Second = second == null ? Guid.Empty : CurveId(second), Axis = axis, Extension = extension };
                // Both sources need a drawing id, since Update can only find them again through
                // those ids.
                if (data.First == Guid.Empty || (second != null && data.Second == Guid.Empty)) return Array.Empty<Line>();
                Line line = Line.Construct(); line.SetTwoPoints(s, e); line.LinePattern = new LinePattern("Layout center line", new double[] { 8, 2, 1, 2 }); line.ColorDef = new ColorDef("Layout center line", System.Drawing.Color.Black);
                line.UserData.Add(AssociativeCenterLineData.Key, data.Encode()); result.Add(line);
            }
            return result.ToArray();
        }
        /// <summary>
        /// Recomputes a tagged line from its sources when it belongs to this patch's view and every
        /// referenced curve resolves; the line applies the new endpoints itself, with undo passed
        /// through.
        /// </summary>
        internal static bool Update(LayoutPatch patch, Line line, IReadOnlyDictionary<Guid, Edge> edges, bool undo)
        {
            AssociativeCenterLineData? data = AssociativeCenterLineData.Read(line); if (data == null || data.ViewId != patch.DrawingViewId) return false;
            ICurve? first = ResolveCurve(patch, data.First, edges), second = data.Second == Guid.Empty ? null : ResolveCurve(patch, data.Second, edges);
            return first != null && (data.Second == Guid.Empty || second != null) && TryGeometry(patch, first, second, data.Axis, data.Extension, out GeoPoint s, out GeoPoint e) && line.ApplyAssociativeCenterLine(s, e, undo);
        }
        /// <summary>
        /// Finds the center line in this view closest to point, within 1e-5, and anchors to it by
        /// its record Id and line parameter.
        /// </summary>
        internal static bool TryMatchPoint(LayoutPatch patch, GeoPoint point, out AssociativeDimensionAnchor? anchor)
        {
            anchor = null; double best = 1e-5;
            foreach (Line line in Lines(patch.AssociationPaperModel))
            {
                AssociativeCenterLineData data = AssociativeCenterLineData.Read(line)!; if (data.ViewId != patch.DrawingViewId) continue;
                // Parameters slightly outside [0, 1] are tolerated so that endpoints still match.
                double t = ((ICurve)line).PositionOf(point); if (t < -1e-8 || t > 1.00000001) continue; double d = ((ICurve)line).PointAt(t) | point;
                // Because the test is <=, a later line at an equal distance replaces an earlier
                // match.
                if (d <= best) { best = d; anchor = new AssociativeDimensionAnchor { EdgeId = data.Id, Mode = AssociativeAnchorMode.CenterLine, Parameter = t }; }
            }
            return anchor != null;
        }
        internal static bool TryResolvePoint(LayoutPatch patch, AssociativeDimensionAnchor anchor, IReadOnlyDictionary<Guid, Edge> edges, out GeoPoint point, out Curve2D.ICurve2D? curve)
        {
            point = GeoPoint.Origin; curve = null;
            // Take(2) is enough to tell a unique match from a duplicated Id; anything other than
            // exactly one line fails.
            Line[] lines = Lines(patch.AssociationPaperModel).Where(l => { var d = AssociativeCenterLineData.Read(l)!; return d.Id == anchor.EdgeId && d.ViewId == patch.DrawingViewId; }).Take(2).ToArray();
            if (lines.Length != 1) return false; AssociativeCenterLineData data = AssociativeCenterLineData.Read(lines[0])!;
            // The anchor counts as broken once either source curve no longer resolves, even if the
            // line itself still exists.
            if (ResolveCurve(patch, data.First, edges) == null || (data.Second != Guid.Empty && ResolveCurve(patch, data.Second, edges) == null)) return false;
            // The curve is projected onto the XY plane, where the paper lines lie.
            point = ((ICurve)lines[0]).PointAt(anchor.Parameter); curve = lines[0].GetProjectedCurve(Plane.XYPlane); return true;
        }
    }
}
