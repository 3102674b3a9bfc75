/*
 * Answers topology, attribute and layer queries and runs edit and view operations, building and
 * validating new geometry from request definitions. Every public entry point runs its work through
 * Dispatch. Reads call Current(false), then ValidateTarget, and then pair their data with
 * Snapshot(). Operations take a longer path: Current, Replay, ValidateTarget, RequirePermission,
 * RequireEditable, the operation itself inside Atomic, then Remember and Present. BuildGeometry
 * turns one definition into a native object, using Number, Vector, Perpendicular and Vertices to
 * reject bad input before anything reaches the project.
 */
using System.Drawing;
using System.Globalization;
using System.Runtime.CompilerServices;
using System.Text.Json;
using CyneVia.Api;
using RalveLin;
using RalveLin.Attribute;
using RalveLin.GeoObject;

namespace CyneVia.Automation;

public sealed partial class CadApiService : ICadAutomationApi, ICadModelApi, ICadApi, IDisposable, ICadFileApi, ICadInteractionApi, ICadWorkspaceApi, ICadJobApi, ICadInputApi
{
    /// <summary>
    /// Collects every face of the object, flattening a solid's shells, and then lists faces, or the
    /// edges and vertices reached through those faces. Distinct removes repeats found through more
    /// than one face, and the result keeps face order, so an index matches one element for as long
    /// as the model is unchanged.
    /// </summary>
    object[] Topology(IGeoObject item, string kind)
    {
        Face[] faces = item switch
        {
            Solid solid => [.. solid.Shells.SelectMany(sh => sh.Faces)],
            Shell shell => shell.Faces,
            Face face => [face],
            _ => Array.Empty<Face>()
        };
        // Any other object, or a shell or solid with no faces, fails here before kind is read, so
        // a bad kind on such an object reports unsupported_geometry.
        if (faces.Length == 0) throw new CadApiException("unsupported_geometry", "Choose a Solid, Shell or Face.");
        return kind switch
        {
            "face" => [.. faces.Cast<object>()],
            "edge" => [.. faces.SelectMany(f => f.AllEdges).Distinct().Cast<object>()],
            "vertex" => [.. faces.SelectMany(f => f.Vertices).Distinct().Cast<object>()],
            _ => throw Invalid("Topology kind must be face, edge or vertex.")
        };
    }

    /// <summary>
    /// Returns null, hidden behind null!, when there is no object or the X extent of its bounding
    /// cube is not finite, so callers must allow a null Bounds3.
    /// </summary>
    static Bounds3 Bounds(IGeoObject? obj)
    {
        if (obj is null) return null!;
        var bounds = obj.GetBoundingCube();
        if (!double.IsFinite(bounds.Xmin) || !double.IsFinite(bounds.Xmax)) return null!;
        return new(new(bounds.Xmin, bounds.Ymin, bounds.Zmin), new(bounds.Xmax, bounds.Ymax, bounds.Zmax));
    }

    public Task<TopologyPage> GetTopologyAsync(TopologyRequest request, CancellationToken cancellationToken = default) =>
        Dispatch(() =>
        {
            ArgumentNullException.ThrowIfNull(request);
            Current(false);
            ValidateTarget(request.DocumentId, request.ExpectedRevision);
            // Skip and Take do the paging: with 10 edges, Offset 8 and Limit 5 give two items with
            // indices 8 and 9, and an offset past the end gives an empty page.
            if (request.Offset < 0 || request.Limit is <1 or >256) throw Invalid("Offset >= 0 and limit 1..256 required.");
            var all = Topology(ResolveEntities([request.EntityId], 1)[0], request.Kind);
            var items = all.Skip(request.Offset).Take(request.Limit).Select((obj, i) =>
            {
                // The index is absolute, Offset plus i, so a reference names the same element
                // whichever page it came from.
                var sub = new SubobjectRef(request.EntityId, revision, request.Kind, request.Offset + i);
                // Faces report their surface type and bounds, plus location and normal only for
                // plane surfaces. Edges report curve type, bounds, start point and length, or
                // "degenerate" and nulls when there is no 3D curve. Vertices report only their
                // position.
                return obj switch
                {
                    Face f => new TopologyItem(sub, f.Surface.GetType().Name, Bounds(f),
                        f.Surface is PlaneSurface plane ? ToPoint(plane.Location) : null,
                        f.Surface is PlaneSurface normalPlane ? ToPoint(normalPlane.Normal) : null, null),
                    Edge e => new TopologyItem(sub, e.Curve3D?.GetType().Name ?? "degenerate",
                        Bounds(e.Curve3D as IGeoObject), e.Curve3D is null ? null : ToPoint(e.Curve3D.StartPoint), null, e.Curve3D?.Length),
                    Vertex v => new TopologyItem(sub, "vertex", null, ToPoint(v.Position), null, null),
                    _ => throw Invalid("Unknown topology.")
                };
            }).ToArray();
            // Reports the full count and the offset so the caller can ask for the next page.
            return new TopologyPage(Snapshot(), items, all.Length, request.Offset);
        }, cancellationToken);

    /// <summary>
    /// Null, invalid and layer-sourced colors all read as byLayer. Explicit colors become two
    /// uppercase hex digits per channel, so R=255, G=128, B=0 gives "FF8000".
    /// </summary>
    static CadColor ColorInfo(ColorDef? color)
    {
        if (color is null || color.Source == ColorDef.ColorSource.Invalid || color.Source == ColorDef.ColorSource.fromLayer) return new("byLayer");
        if (color.Source == ColorDef.ColorSource.FromParent) return new("byBlock");
        return color.IsCadForegroundColor
            ? new("foreground")
            : new("rgb", $"{color.Color.R:X2}{color.Color.G:X2}{color.Color.B:X2}");
    }

    /// <summary>
    /// Reverses ColorInfo. With layer true, byLayer and byBlock fall through to the exception,
    /// because a layer accepts only foreground or rgb.
    /// </summary>
    static ColorDef ColorValue(CadColor c, bool layer = false)
    {
        ArgumentNullException.ThrowIfNull(c);
        // Foreground maps to a fixed definition named "7" with white as its color.
        if (c.Mode == "foreground")
            return new("7", Color.White);
        if (c.Mode == "byLayer" && !layer)
            return ColorDef.CDfromLayer;
        if (c.Mode == "byBlock" && !layer)
            return ColorDef.CDfromParent;
        // Needs exactly six hex digits: "FF8000" parses to 0xFF8000, and the shifts and masks give
        // 255, 128 and 0 with full alpha.
        if (c.Mode == "rgb" && c.Rgb?.Length == 6 && int.TryParse(c.Rgb, NumberStyles.HexNumber, CultureInfo.InvariantCulture, out int value))
            return new("API RGB " + c.Rgb, Color.FromArgb(255, (value >> 16) & 255, (value >> 8) & 255, value & 255));
        throw Invalid("Color requires mode byLayer/byBlock/foreground/rgb and six hexadecimal RGB digits for rgb. Layers allow only foreground/rgb.");
    }

    public Task<AttributePage> GetAttributesAsync(EntityDetailsRequest request, CancellationToken cancellationToken = default) =>
        Dispatch(() => { ArgumentNullException.ThrowIfNull(request); Current(false);
            ValidateTarget(request.DocumentId, request.ExpectedRevision);
            // Color is null for objects without IColorDef. Pattern and width names are null when
            // the object lacks them, and an object with no layer counts as unlocked.
            return new AttributePage(Snapshot(), ResolveEntities(request.EntityIds).Select(o => { var d = Describe(o); return new AttributeInfo(d,
                o is IColorDef ic ? ColorInfo(ic.ColorDef) : null,
                (o as ILinePattern)?.LinePattern?.Name, (o as ILineWidth)?.LineWidth?.Name,
                o.Layer?.Locked ?? false); }).ToArray()); }, cancellationToken);

    public Task<LayerPage> GetLayersAsync(DocumentRequest request, CancellationToken cancellationToken = default) =>
        Dispatch(() => { ArgumentNullException.ThrowIfNull(request); Current(false); ValidateTarget(request.DocumentId, request.ExpectedRevision);
            LayerList l = project.LayerList;
            // Lists each layer and flags the current one by reference. It also gives the names
            // from the project's line pattern and line width lists, the values that can be
            // assigned.
            return new LayerPage(Snapshot(), Enumerable.Range(0, l.Count).Select(i => l[i]!).Select(x =>
                new LayerInfo(x.Name, ColorInfo(x.ColorDef), x.LinePattern?.Name, x.LineWidth?.Name, x.Locked, x.Transparency, x == l.Current)).ToArray(),
                Enumerable.Range(0, project.LinePatternList.Count).Select(i => project.LinePatternList[i].Name).ToArray(),
                Enumerable.Range(0, project.LineWidthList.Count).Select(i => project.LineWidthList[i].Name).ToArray()); }, cancellationToken);

    public Task<EditResult> ExecuteOperationAsync(OperationRequest request, CancellationToken cancellationToken = default)
    {
        ArgumentNullException.ThrowIfNull(request);
        // Opening a document takes its own path and never enters the immediate dispatch below.
        if (request.Operation == "document.open")
            return OpenDocumentAsync(request, cancellationToken);
        return ExecuteImmediateOperationAsync(request, cancellationToken);
    }

    Task<EditResult> ExecuteImmediateOperationAsync(OperationRequest request, CancellationToken cancellationToken) => Dispatch(() => { ArgumentNullException.ThrowIfNull(request);
        // Temporary operations only change views, captures and highlights. They skip
        // RequireEditable and are reported as not changing the document.
        bool temporary = request.Operation is "view.capture" or "layout.activate" or "view.activate"
            or "measure.highlight" or "animation.control";
        // Every edit is modal, and so is view.activate, the one modal temporary operation.
        bool modal = !temporary || request.Operation == "view.activate";
        // Temporary operations, plus the listed layout and animation ones, also ask Current for a
        // frame.
        bool frame = temporary || request.Operation is "layout.annotations" or "layout.view" or "animation.view" or "animation.drive" or "animation.schedule";
        var previous = Current(modal, frame);
        // The fingerprint serializes the whole request, so a repeated OperationId with any changed
        // field does not match. Replay runs before ValidateTarget, so a matching repeat gets the
        // stored result without its expected revision being checked again.
        var fingerprint = "operation:" + JsonSerializer.Serialize(request, LocalProtocol.Json);
        var replayed = Replay(request.DocumentId, request.OperationId, fingerprint);
        if (replayed is not null) return replayed;
        ValidateTarget(request.DocumentId, request.ExpectedRevision);
        RequirePermission(request.Operation);
        // An empty array is passed because no target objects are known yet; the handlers check
        // their own objects.
        if (!temporary) RequireEditable([]);
        IGeoObject[] objects;
        try
        {
            // Names not listed fall to WorkspaceOperation. A JsonException from reading parameters
            // becomes an invalid-request error.
            objects = request.Operation switch
            {
                "image.import" => ImportImage(Parameters<ImportImageParameters>(request)),
                "fill.create" => CreateFills(Parameters<CreateFillsParameters>(request)),
                "fill.set" => SetFill(Parameters<SetFillParameters>(request)),
                "geometry.create" => CreateObjects(Parameters<CreateObjectsParameters>(request)),
                "geometry.update" => UpdateGeometry(Parameters<UpdateGeometryParameters>(request)),
                "text.update" => UpdateText(Parameters<UpdateTextParameters>(request)),
                "curve.trim" => TrimCurve(Parameters<TrimCurveParameters>(request)),
                "entities.rotate" => Rotate(Parameters<RotateParameters>(request)),
                "entities.scale" => Scale(Parameters<ScaleParameters>(request)),
                "entities.mirror" => Mirror(Parameters<MirrorParameters>(request)),
                "entities.array.linear" => LinearArray(Parameters<LinearArrayParameters>(request)),
                "entities.array.circular" => CircularArray(Parameters<CircularArrayParameters>(request)),
                "attributes.set" => SetAttributes(Parameters<SetAttributesParameters>(request)),
                "layers.set" => SetLayer(Parameters<SetLayerParameters>(request)),
                "layers.delete" => DeleteLayer(Parameters<DeleteLayerParameters>(request)),
                _ => WorkspaceOperation(request)
            };
        }
        catch (JsonException e) { throw Invalid(e.Message); }
        // The result is stored with Remember before Present runs. The selection is only replaced
        // when the caller asks for it and at least one object came back.
        var result = new EditResult(Snapshot(), [.. objects.Select(Describe)], !temporary);
        Remember(request.OperationId, fingerprint, result);
        Present(previous, request.SelectResult && objects.Length > 0 ? objects : null);
        return result;
    }, cancellationToken);

    /// <summary>
    /// Rejects directions of length 1e-12 or less unless nonzero is false.
    /// </summary>
    static GeoVector Vector(Point3 p, bool nonzero = true)
    {
        var v = new GeoVector(Point(p).x, Point(p).y, Point(p).z);
        if (nonzero && v.Length <= 1e-12) throw Invalid("Direction must be nonzero.");
        return v;
    }
    /// <summary>
    /// Rejects NaN, infinities and values outside the range, ±1e9 by default, and returns the value
    /// so it can be used inline.
    /// </summary>
    static double Number(double value, double minimum = -1_000_000_000, double maximum = 1_000_000_000)
    {
        if (!double.IsFinite(value) || value < minimum || value > maximum) throw Invalid($"Number must be between {minimum} and {maximum}.");
        return value;
    }
    static void Perpendicular(GeoVector x, GeoVector y)
    {
        // A relative test of the scalar product: x=(1,0,0) and y=(1e-9,1,0) give 1e-9, within the
        // limit of about 1e-8, so they pass.
        if (Math.Abs(x * y) > 1e-8 * x.Length * y.Length) throw Invalid("Axes must be perpendicular.");
    }

    static IGeoObject BuildGeometry(GeometryDefinition d)
    {
        ArgumentNullException.ThrowIfNull(d);
        // Exactly one of the eight definitions must be set; none or two of them fails.
        if (new object?[] { d.Line, d.Circle, d.Arc, d.Polyline, d.Ellipse, d.Spline, d.Text,
            d.Point }.Count(o => o is not null) != 1)
            throw Invalid("Specify exactly one geometry definition.");
        IGeoObject geometry;
        if (d.Line is { } line)
        {
            GeoPoint start = Point(line.Start), end = Point(line.End);
            // Endpoints closer than 1e-6 are refused.
            if (start.Distance(end) <= 1e-6) throw Invalid("Line endpoints must differ.");
            var oLine = Line.Construct(); oLine.SetTwoPoints(start, end); geometry = oLine;
        }
        else if (d.Circle is { } circle)
        {
            GeoPoint center = Point(circle.Center);
            var oCircle = Ellipse.Construct();
            // The circle's plane comes from the centre and the normal, and its radius must be at
            // least 1e-6.
            oCircle.SetCirclePlaneCenterRadius(new Plane(center, Vector(circle.Normal)), center, Number(circle.Radius, 1e-6));
            geometry = oCircle;
        }
        else if (d.Arc is { } arc)
        {
            GeoPoint center = Point(arc.Center);
            // The centre-to-start vector gives both the radius and the zero-angle axis. The
            // plane's second axis is z ^ x, so x must be perpendicular to the normal.
            GeoVector x = Point(arc.Start) - center, z = Vector(arc.Normal);
            Number(x.Length, 1e-6);
            Perpendicular(x, z);
            // The sweep stays short of a full turn and must be nonzero; 90 degrees becomes π/2,
            // starting at angle 0.
            Number(arc.SweepDegrees, -359.999999, 359.999999);
            if (Math.Abs(arc.SweepDegrees) < 1e-6) throw Invalid("Arc sweep must be nonzero.");
            var oArc = Ellipse.Construct();
            oArc.SetArcPlaneCenterRadiusAngles(new Plane(center, x, z ^ x), center, x.Length, 0, arc.SweepDegrees * Math.PI / 180);
            geometry = oArc;
        }
        else if (d.Polyline is { } polyline)
        {
            // A closed polyline needs three vertices, an open one two.
            GeoPoint[] points = Vertices(polyline.Vertices, polyline.Closed ? 3 : 2, polyline.Closed);
            var oPolyline = Polyline.Construct(); oPolyline.SetPoints(points, polyline.Closed); geometry = oPolyline;
        }
        else if (d.Ellipse is { } ellipse)
        {
            GeoPoint center = Point(ellipse.Center); var major = Vector(ellipse.MajorAxis); var minor = Vector(ellipse.MinorAxis);
            Perpendicular(major, minor);
            // Start and sweep each lie within ±360 degrees and are stored in radians, so a start
            // of 45 gives π/4.
            Number(ellipse.StartDegrees, -360, 360); Number(ellipse.SweepDegrees, -360, 360);
            if (Math.Abs(ellipse.SweepDegrees) < 1e-6) throw Invalid("Sweep must be nonzero.");
            var oEllipse = Ellipse.Construct(); oEllipse.SetEllipseCenterAxis(center, major, minor);
            oEllipse.StartParameter = ellipse.StartDegrees * Math.PI / 180; oEllipse.SweepParameter = ellipse.SweepDegrees * Math.PI / 180;
            geometry = oEllipse;
        }
        else if (d.Spline is { } spline)
        {
            GeoPoint[] pts = Vertices(spline.ThroughPoints, spline.Closed ? 3 : 2, spline.Closed);
            // Vertices are checked before the degree, so bad points are reported first.
            if (spline.Degree is < 1 or > 5) throw Invalid("Spline degree must be 1..5.");
            var oSpline = BSpline.Construct();
            if (!oSpline.ThroughPoints(pts, spline.Degree, spline.Closed, null)) throw Invalid("Spline interpolation failed.");
            geometry = oSpline;
        }
        else if (d.Text is { } text)
        {
            // Content must be 1..32768 characters and the font 1..128 characters; both directions
            // are normalized before they are stored.
            if (string.IsNullOrEmpty(text.Content) || text.Content.Length > 32768 || string.IsNullOrWhiteSpace(text.Font) || text.Font.Length > 128)
                throw Invalid("Provide text (1..32768 chars) and a font name.");
            GeoVector x = Vector(text.XDirection), y = Vector(text.YDirection);
            Perpendicular(x, y);
            var oText = Text.Construct();
            oText.Location = Point(text.Location);
            oText.LineDirection = x.Normalized;
            oText.GlyphDirection = y.Normalized;
            oText.TextSize = Number(text.Height, 1e-6);
            oText.Font = text.Font;
            oText.TextString = text.Content;
            geometry = oText;
        }
        else
        {
            // Only Point can remain here, since the count check above allowed exactly one
            // definition.
            var oPoint = RalveLin.GeoObject.Point.Construct(); oPoint.Location = Point(d.Point!); geometry = oPoint;
        }
        ValidateGeometry(geometry);
        return geometry;
    }

    static GeoPoint[] Vertices(Point3[] points, int min, bool closed)
    {
        // Caps each list at 4096 points, the same figure CreateObjects and UpdateGeometry use for
        // a whole batch.
        if (points is null || points.Length < min || points.Length > 4096)
            throw Invalid($"Provide {min}..4096 vertices.");
        GeoPoint[] result = [.. points.Select(Point)];
        // For a closed list [(0,0,0),(1,0,0),(0,0,0)] each neighbour pair differs, but the first
        // and last match, so it is refused.
        for (int i = 1; i < result.Length; i++) if (result[i].Distance(result[i - 1]) <= 1e-6) throw Invalid("Consecutive vertices must differ.");
        if (closed && result[0].Distance(result[^1]) <= 1e-6) throw Invalid("Do not repeat the closing vertex.");
        return result;
    }

    IGeoObject[] CreateObjects(CreateObjectsParameters p)
    {
        // Every definition is built before anything is added, so one bad definition rejects the
        // whole batch. New objects take the current color, then the project defaults.
        if (p.Objects is null || p.Objects.Length is < 1 or > 1000) throw Invalid("Provide 1..1000 objects.");
        if (project.LayerList.Current?.Locked == true) throw new CadApiException("layer_locked", "Current layer is locked.");
        // Only polyline vertices and spline through-points count toward the batch limit.
        if (p.Objects.Sum(d => (d?.Polyline?.Vertices?.Length ?? 0) + (d?.Spline?.ThroughPoints?.Length ?? 0)) > 4096) throw Invalid("Batch vertex limit is 4096.");
        var objects = p.Objects.Select(BuildGeometry).ToArray();
        foreach (var o in objects)
        {
            if (o is IColorDef c) c.ColorDef = project.ColorList.Current;
            project.SetDefaults(o);
        }
        Atomic(() => AddObjects(objects));
        return objects;
    }

    IGeoObject[] UpdateGeometry(UpdateGeometryParameters p)
    {
        // ResolveEntities returns objects in update order, so index i pairs each entity with its
        // new geometry.
        if (p.Updates is null || p.Updates.Any(u => u is null)) throw Invalid("Updates are required.");
        if (p.Updates.Sum(u => (u.Geometry?.Polyline?.Vertices?.Length ?? 0) + (u.Geometry?.Spline?.ThroughPoints?.Length ?? 0)) > 4096) throw Invalid("Batch vertex limit is 4096.");
        var objects = ResolveEntities([.. p.Updates.Select(u => u.EntityId)]);
        RequireEditable(objects);
        var prepared = p.Updates.Select(u => BuildGeometry(u.Geometry)).ToArray();
        // The runtime types must match exactly. A circle, an arc and an ellipse are all Ellipse
        // objects, so one of these may replace another, but a Line cannot become a Polyline.
        for (int i = 0; i < objects.Length; i++)
            if (objects[i].GetType() != prepared[i].GetType()) throw new CadApiException("geometry_type_mismatch", "Update must preserve the native object type.");
        // Geometry is copied only after every update has been built and type-checked, all inside
        // one Atomic call.
        Atomic(() => { for (int i = 0; i < objects.Length; i++) objects[i].CopyGeometry(prepared[i]); });
        return objects;
    }
}
