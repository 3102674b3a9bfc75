/*
 * Attaches a text or image label to a face by storing its placement in the face surface's (u,v)
 * parameter space, along with the label's pixels as a base64 PNG. Create and Reposition turn a 3D
 * centre, a size and a rotation into a parametric centre and two parametric axis vectors, using
 * the surface's tangent frame at that point. Apply copies the label, through ConnectedFaces, onto
 * every face that shares the seed's surface geometry and orientation, and writes the new
 * SurfaceLabelSet lists only after all checks pass. At paint time, BuildMesh clips the face's
 * triangles to the label square and gives each kept vertex a texture coordinate.
 */
using System.Drawing.Drawing2D;
using System.IO;

namespace RalveLin.GeoObject;

/// <summary>
/// One label whose placement is kept in parametric space: Center is its middle, and XAxis and YAxis
/// span its full width and height, so the label covers Center ± half of each axis.
/// </summary>
[Serializable]
public sealed class SurfaceLabel : IJsonSerialize
{
    /// <summary>
    /// A new GUID by default; the clone-based methods keep it unless WithId is used, and Apply
    /// finds a label's copies on all connected faces by this value.
    /// </summary>
    public string Id { get; private set; } = Guid.NewGuid().ToString();
    public string? Text { get; private set; }
    public string? ImageName { get; private set; }
    /// <summary>
    /// Base64 PNG that holds the label's pixel data; it is serialized, while the decoded bitmap
    /// below is not.
    /// </summary>
    string? png;
    /// <summary>
    /// Decoded cache of png, rebuilt on demand by Pixels after deserialization.
    /// </summary>
    [NonSerialized] System.Drawing.Bitmap? bitmap;
    public string FontName { get; private set; }
    public int ColorArgb { get; private set; }
    public double Width { get; private set; }
    public double Height { get; private set; }
    public double RotationDegrees { get; private set; }
    public GeoPoint2D Center { get; private set; }
    public GeoVector2D XAxis { get; private set; }
    public GeoVector2D YAxis { get; private set; }

    public System.Drawing.Bitmap Pixels
    {
        get
        {
            // GDI+ ties a stream-loaded bitmap to its stream, so the image is copied into a
            // standalone bitmap before the stream is disposed.
            if (bitmap is null)
            {
                using MemoryStream ms = new(Convert.FromBase64String(png!));
                using System.Drawing.Bitmap b = new(ms);
                bitmap = new(b);
            }
            return bitmap;
        }
    }

    public static SurfaceLabel Create(Face face, GeoPoint center, double width, double height,
        double rotationDegrees, string? text, string? imagePath, string fontName = "Yu Gothic",
        int colorArgb = unchecked((int)0xFF000000))
    {
        if (face == null || !double.IsFinite(width) || !double.IsFinite(height) || width <= Precision.eps || height <= Precision.eps || !double.IsFinite(rotationDegrees))
            throw new ArgumentException("幅と高さは正の有限値で指定してください。");
        bool hasImage = !string.IsNullOrWhiteSpace(imagePath);
        // Exactly one of text or image must be given; both or neither is rejected.
        if (hasImage == !string.IsNullOrWhiteSpace(text)) throw new ArgumentException("文字または画像のどちらか一方を指定してください。");

        GeoPoint2D p = face.Surface.PositionOf(center);
        if (!face.Contains(ref p, true)) throw new ArgumentException("ラベルの中心を対象面の内側に指定してください。");
        GeoVector du = face.Surface.UDirection(p), dv = face.Surface.VDirection(p);
        // a, b and c are the first fundamental form at p, and det is its determinant.
        double a = du * du, b = du * dv, c = dv * dv, det = a * c - b * b;
        // Param solves the 2×2 system that writes a tangent vector as u and v steps. For example,
        // with du=(2,0,0) and dv=(0,1,0), a=4, b=0, c=1 and det=4, so v=(4,0,0) gives (8/4, 0) =
        // (2,0).
        GeoVector2D Param(GeoVector v) => new((v * du * c - v * dv * b) / det, (v * dv * a - v * du * b) / det);
        // A det that is tiny relative to a·c means du and dv are nearly parallel, or one of them
        // nearly vanishes, so Param would blow up.
        if (!double.IsFinite(det) || det <= a * c * 1e-12 || a < 1e-20 || c < 1e-20)
            throw new ArgumentException("この位置は曲面の極・特異点です。中心を少し移動してください。");
        // Gram–Schmidt gives an orthonormal tangent frame: e1 runs along u, and e2 is dv with its
        // u component removed.
        GeoVector e1 = du.Normalized, e2 = (dv - b / a * du).Normalized;
        double rad = rotationDegrees * Math.PI / 180;
        // The width and height vectors are the frame rotated by rotationDegrees, so they are 3D
        // lengths that Param then converts into parametric extents.
        GeoVector wv = width * (Math.Cos(rad) * e1 + Math.Sin(rad) * e2);
        GeoVector hv = height * (-Math.Sin(rad) * e1 + Math.Cos(rad) * e2);
        SurfaceLabel result = new() { Center = p, XAxis = Param(wv), YAxis = Param(hv), Width = width, Height = height,
            RotationDegrees = rotationDegrees, Text = text, ImageName = hasImage ? System.IO.Path.GetFileName(imagePath) : null,
            FontName = fontName, ColorArgb = colorArgb };
        // The sum of the absolute u parts is the width of the label's parametric bounding box; it
        // must stay below one period, or BuildMesh's shifted copies would overlap.
        if ((face.Surface.IsUPeriodic && Math.Abs(result.XAxis.x) + Math.Abs(result.YAxis.x) >= face.Surface.UPeriod) ||
            (face.Surface.IsVPeriodic && Math.Abs(result.XAxis.y) + Math.Abs(result.YAxis.y) >= face.Surface.VPeriod))
            throw new ArgumentException("ラベルが曲面を一周以上覆います。幅・高さを小さくしてください。");
        using System.Drawing.Bitmap pixels = hasImage ? ReadImage(imagePath!) : RenderText(text!, fontName, colorArgb, width / height);
        using MemoryStream mem = new(); pixels.Save(mem, System.Drawing.Imaging.ImageFormat.Png);
        // The saved bitmap is disposed at the end of this scope, so the cache keeps its own copy.
        result.png = Convert.ToBase64String(mem.ToArray()); result.bitmap = new(pixels);
        return result;
    }

    static System.Drawing.Bitmap ReadImage(string path)
    {
        if (!System.IO.Path.IsPathFullyQualified(path)) throw new ArgumentException("画像には絶対パスを指定してください。");
        using var image = System.Drawing.Image.FromFile(path);
        if ((long)image.Width * image.Height > 64000000) throw new ArgumentException("画像は6400万画素以下にしてください。");
        // The longer side is shrunk to at most 2048 pixels and never enlarged; a 4096×1024 image
        // gets scale 0.5 and becomes 2048×512.
        double scale = Math.Min(1, 2048d / Math.Max(image.Width, image.Height));
        var result = new System.Drawing.Bitmap(Math.Max(1, (int)(image.Width * scale)), Math.Max(1, (int)(image.Height * scale)),
            System.Drawing.Imaging.PixelFormat.Format32bppArgb);
        using var g = System.Drawing.Graphics.FromImage(result);
        // SourceCopy writes alpha as it is instead of blending it onto the empty canvas.
        g.CompositingMode = CompositingMode.SourceCopy;
        g.InterpolationMode = InterpolationMode.HighQualityBicubic;
        g.DrawImage(image, new System.Drawing.Rectangle(0, 0, result.Width, result.Height));
        return result;
    }

    static System.Drawing.Bitmap RenderText(string text, string fontName, int color, double aspect)
    {
        if (text.Length > 4096) throw new ArgumentException("文字は4096文字以下にしてください。");
        // The canvas matches the label's width/height ratio, with a longer side of 1024 and a
        // shorter side of at least 32; aspect 2 gives 1024×512.
        int w = aspect >= 1 ? 1024 : Math.Max(32, (int)(1024 * aspect)), h = aspect <= 1 ? 1024 : Math.Max(32, (int)(1024 / aspect));
        var result = new System.Drawing.Bitmap(w, h, System.Drawing.Imaging.PixelFormat.Format32bppArgb);
        using var g = System.Drawing.Graphics.FromImage(result);
        g.Clear(System.Drawing.Color.Transparent);
        g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAliasGridFit;
        using var font = new System.Drawing.Font(string.IsNullOrWhiteSpace(fontName) ? "Yu Gothic" : fontName, 100, System.Drawing.GraphicsUnit.Pixel);
        using var format = new System.Drawing.StringFormat(System.Drawing.StringFormat.GenericTypographic)
            { Alignment = System.Drawing.StringAlignment.Center, LineAlignment = System.Drawing.StringAlignment.Center };
        var size = g.MeasureString(text, font, 100000, format);
        // The text is measured at 100 px and scaled to fit the canvas minus a 4 px margin on each
        // side.
        float fit = Math.Min((w - 8) / Math.Max(size.Width, 1), (h - 8) / Math.Max(size.Height, 1));
        using var fitted = new System.Drawing.Font(font.FontFamily, Math.Max(1, 100 * fit), System.Drawing.GraphicsUnit.Pixel);
        using var brush = new System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(color));
        g.DrawString(text, fitted, brush, new System.Drawing.RectangleF(4, 4, w - 8, h - 8), format);
        return result;
    }

    /// <summary>
    /// Maps the placement into another face's parameter space. MemberwiseClone is shallow, so Id,
    /// png and the bitmap cache are shared with the original.
    /// </summary>
    internal SurfaceLabel Reparameterized(ModOp2D map)
    {
        SurfaceLabel result = (SurfaceLabel)MemberwiseClone();
        result.Center = map * Center;
        result.XAxis = map * XAxis;
        result.YAxis = map * YAxis;
        return result;
    }

    public SurfaceLabel Reposition(Face face, GeoPoint center, double width, double height, double degrees)
    {
        GeoPoint2D p = face.Surface.PositionOf(center);
        if (!face.Contains(ref p, true)) throw new ArgumentException("中心を対象面の内側に指定してください。");
        GeoVector du = face.Surface.UDirection(p), dv = face.Surface.VDirection(p);
        double a = du * du, b = du * dv, c = dv * dv, det = a * c - b * b;
        GeoVector2D Param(GeoVector v) => new((v * du * c - v * dv * b) / det, (v * dv * a - v * du * b) / det);
        if (!double.IsFinite(det) || det <= a * c * 1e-12 || a < 1e-20 || c < 1e-20 || !double.IsFinite(width + height + degrees) || width <= Precision.eps || height <= Precision.eps)
            throw new ArgumentException("曲面の特異点または不正な寸法です。");
        GeoVector e1 = du.Normalized, e2 = (dv - b / a * du).Normalized;
        double r = degrees * Math.PI / 180;
        // Reading Pixels decodes the cache once, so that the moved copy shares the same bitmap.
        SurfaceLabel result = (SurfaceLabel)MemberwiseClone(); result.bitmap = Pixels; result.Center = p;
        result.Width = width; result.Height = height; result.RotationDegrees = degrees;
        result.XAxis = Param(width * (Math.Cos(r) * e1 + Math.Sin(r) * e2));
        result.YAxis = Param(height * (-Math.Sin(r) * e1 + Math.Cos(r) * e2));
        if ((face.Surface.IsUPeriodic && Math.Abs(result.XAxis.x) + Math.Abs(result.YAxis.x) >= face.Surface.UPeriod) ||
            (face.Surface.IsVPeriodic && Math.Abs(result.XAxis.y) + Math.Abs(result.YAxis.y) >= face.Surface.VPeriod))
            throw new ArgumentException("ラベルが曲面を一周以上覆います。");
        return result;
    }

    public SurfaceLabel WithId(string id) { SurfaceLabel result = (SurfaceLabel)MemberwiseClone(); result.Id = id; return result; }


    /// <summary>Applies add/replace/remove to the seed face and its connected faces.</summary>
    public static void Apply(Face seed, SurfaceLabel label, string mode, string? previousId = null)
    {
        if (mode is not ("add" or "replace" or "remove")) throw new ArgumentException("不正な操作です。");
        // Outside a Shell, only the seed face is searched for the previous label.
        var faces = seed.Owner is Shell shell ? shell.Faces : new[] { seed };
        var next = new Dictionary<Face, List<SurfaceLabel>>();
        var position = new Dictionary<Face, int>();
        if (mode != "add")
        {
            // previousId must exist on the seed itself, not just somewhere in the shell.
            if (previousId is null || !(seed.SurfaceLabels?.Items.Any(l => l.Id == previousId) ?? false))
                throw new ArgumentException("対象のラベルが見つかりません。");
            foreach (Face fc in faces)
            {
                var existing = fc.SurfaceLabels?.Items;
                if (existing != null && existing.Any(l => l.Id == previousId))
                {
                    // The old index is recorded so that replace can put the new label back at the
                    // same place in the face's list.
                    position[fc] = Array.FindIndex(existing, l => l.Id == previousId);
                    next[fc] = existing.Where(l => l.Id != previousId).ToList();
                }
            }
        }
        if (mode != "remove")
            foreach ((Face fc, SurfaceLabel placed) in ConnectedPlacements(seed, label))
            {
                // Faces that did not hold the old label start from their current list.
                if (!next.TryGetValue(fc, out var list)) next[fc] = list = fc.SurfaceLabels?.Items.ToList() ?? new();
                // The index is clamped because other removals may have shortened the list.
                if (mode == "replace" && position.TryGetValue(fc, out int i)) list.Insert(Math.Min(i, list.Count), placed);
                else list.Add(placed);
            }
        // SurfaceLabelSet enforces the 32-label limit here, and the lock check follows; both can
        // throw before any face is changed, so the update is all-or-nothing.
        var updates = next.ToDictionary(pair => pair.Key, pair => new SurfaceLabelSet(pair.Value));
        if (updates.Keys.Any(fc => fc.Layer?.Locked == true)) throw new InvalidOperationException("接続面のレイヤーがロックされています。");
        foreach (var update in updates) update.Key.SurfaceLabels = update.Value;
    }

    public static IEnumerable<(Face Face, SurfaceLabel Label)> ConnectedPlacements(Face seed, SurfaceLabel label)
    {
        foreach ((Face fc, ModOp2D local) in ConnectedFaces(seed)) yield return (fc, label.Reparameterized(local));
    }

    /// <summary>
    /// A lazy breadth-first walk over edge neighbours in the same owner that lie on the same
    /// underlying surface. Each face comes with the map from seed parameters to its own, and the
    /// maps are composed along the path. Errors are raised only during enumeration.
    /// </summary>
    internal static IEnumerable<(Face Face, ModOp2D MapFromSeedToFace)> ConnectedFaces(Face seed)
    {
        var queue = new Queue<(Face face, ModOp2D local)>(); var seen = new HashSet<Face>();
        queue.Enqueue((seed, ModOp2D.Identity));
        while (queue.Count > 0)
        {
            // A face can be queued more than once before it is visited, so duplicates are dropped
            // at dequeue time.
            var (face, local) = queue.Dequeue(); if (!seen.Add(face)) continue;
            // Hitting this limit aborts the walk mid-enumeration.
            if (seen.Count > 512) throw new ArgumentException("連続面が多すぎます。対象を分割してください。");
            yield return (face, local);
            foreach (Edge edge in face.AllEdges)
            {
                Face? other = edge.PrimaryFace == face ? edge.SecondaryFace : edge.PrimaryFace;
                if (other != null && !seen.Contains(other) && other.Owner == seed.Owner && face.Surface.SameGeometry(face.GetUVBounds(), other.Surface, other.GetUVBounds(), Precision.eps * 10, out ModOp2D map))
                {
                    GeoPoint2D q = face.Surface.PositionOf(edge.Vertex1.Position);
                    // The normals are compared at the edge's first vertex; a neighbour whose unit
                    // normal differs, with a dot product below 0.999, is not followed.
                    if (!(face.Surface.GetNormal(q).Normalized * other.Surface.GetNormal(map * q).Normalized < 0.999))
                        queue.Enqueue((other, map * local));
                }
            }
        }
    }

    public void GetObjectData(IJsonWriteData data)
    { data.AddProperty("Id",Id); data.AddProperty("Text",Text); data.AddProperty("ImageName",ImageName); data.AddProperty("FontName",FontName); data.AddProperty("ColorArgb",ColorArgb); data.AddProperty("Width",Width); data.AddProperty("Height",Height); data.AddProperty("RotationDegrees",RotationDegrees); data.AddProperty("Center",Center); data.AddProperty("XAxis",XAxis); data.AddProperty("YAxis",YAxis); data.AddProperty("Png",png); }
    /// <summary>
    /// The cache is cleared so that Pixels decodes the newly read png.
    /// </summary>
    public void SetObjectData(IJsonReadData data)
    { Id=data.GetProperty<string>("Id"); Text=data.GetPropertyOrDefault<string>("Text")!; ImageName=data.GetPropertyOrDefault<string>("ImageName")!; FontName=data.GetPropertyOrDefault<string>("FontName")!; ColorArgb=data.GetProperty<int>("ColorArgb"); Width=data.GetProperty<double>("Width"); Height=data.GetProperty<double>("Height"); RotationDegrees=data.GetProperty<double>("RotationDegrees"); Center=data.GetProperty<GeoPoint2D>("Center"); XAxis=data.GetProperty<GeoVector2D>("XAxis"); YAxis=data.GetProperty<GeoVector2D>("YAxis"); png=data.GetProperty<string>("Png"); bitmap=null; }
}

/// <summary>List of labels attached to one face.</summary>
[Serializable]
public sealed class SurfaceLabelSet : IJsonSerialize, ICloneable
{
    SurfaceLabel[] labels = Array.Empty<SurfaceLabel>();
    /// <summary>
    /// Returns a copy of the array, so callers cannot change the stored list.
    /// </summary>
    public SurfaceLabel[] Items => (SurfaceLabel[])labels.Clone();

    public SurfaceLabelSet() { }
    public SurfaceLabelSet(IEnumerable<SurfaceLabel> items)
    {
        labels = items.ToArray();
        if (labels.Length > 32) throw new ArgumentException("1面のラベルは32個までです。");
    }

    /// <summary>
    /// Copies the array but shares the label objects.
    /// </summary>
    public object Clone() => new SurfaceLabelSet(labels);
    internal SurfaceLabelSet Reparameterized(ModOp2D map) => new(labels.Select(l => l.Reparameterized(map)));

    public void GetObjectData(IJsonWriteData data) => data.AddProperty("Labels", labels);
    public void SetObjectData(IJsonReadData data) => labels = data.GetProperty<SurfaceLabel[]>("Labels") ?? Array.Empty<SurfaceLabel>();

    public void Paint(Face face, IPaintTo3D paint, GeoPoint[] points, GeoPoint2D[] uv, int[]? indices)
    {
        // Labels are drawn only by painters that implement ISurfaceLabelPainter and only outside
        // selection mode, and they need the face's uv and index arrays.
        if (paint.SelectMode || paint is not ISurfaceLabelPainter painter || uv == null || indices == null) return;
        foreach (SurfaceLabel label in labels)
        {
            BuildMesh(face, label, points, uv, indices, out GeoPoint[] p, out GeoPoint2D[] t);
            // BuildMesh emits unshared triangle vertices, so the indices are simply 0..n-1.
            if (p.Length > 0) painter.SurfaceLabel(label.Pixels, p, t, Enumerable.Range(0, p.Length).ToArray());
        }
    }

    public static void BuildMesh(Face face, SurfaceLabel label, GeoPoint[] points, GeoPoint2D[] uv, int[] indices,
        out GeoPoint[] outputPoints, out GeoPoint2D[] outputTexture)
    {
        var outP = new List<GeoPoint>(); var outT = new List<GeoPoint2D>();
        // det is the determinant of the matrix [XAxis YAxis]; it is inverted below to turn
        // parameters into texture coordinates.
        double det = label.XAxis.x * label.YAxis.y - label.XAxis.y * label.YAxis.x;
        if (Math.Abs(det) < 1e-30 || !double.IsFinite(det)) { outputPoints = Array.Empty<GeoPoint>(); outputTexture = Array.Empty<GeoPoint2D>(); return; }
        // On periodic surfaces the label is also tried one period to each side, so a label that
        // crosses the seam appears on both sides of it.
        int minI = face.Surface.IsUPeriodic ? -1 : 0, maxI = face.Surface.IsUPeriodic ? 1 : 0;
        int minJ = face.Surface.IsVPeriodic ? -1 : 0, maxJ = face.Surface.IsVPeriodic ? 1 : 0;
        for (int i = minI; i <= maxI; i++) for (int j = minJ; j <= maxJ; j++)
        {
            double cx = label.Center.x + i * (face.Surface.IsUPeriodic ? face.Surface.UPeriod : 0);
            double cy = label.Center.y + j * (face.Surface.IsVPeriodic ? face.Surface.VPeriod : 0);
            Vertex At(int p)
            {
                double dx = uv[p].x - cx, dy = uv[p].y - cy;
                // Texture coordinates come from inverting the axes around the centre, offset by
                // 0.5. With XAxis=(2,0), YAxis=(0,1) and det=2, the point centre+(1,0.5) gives
                // (0.5+0.5, 0.5+0.5) = (1,1), a corner.
                return new(points[p], new((0.5 + (dx * label.YAxis.y - dy * label.YAxis.x) / det), (0.5 + (label.XAxis.x * dy - label.XAxis.y * dx) / det)));
            }
            for (int k = 0; k + 2 < indices.Length; k += 3)
            {
                var poly = new List<Vertex> { At(indices[k]), At(indices[k + 1]), At(indices[k + 2]) };
                // Each triangle is clipped to the four sides of the texture unit square; the loop
                // stops early once nothing remains.
                for (int edge = 0; edge < 4 && poly.Count > 0; edge++) poly = Clip(poly, edge);
                // The clipped polygon is convex, so it is fanned into triangles from its first
                // vertex.
                for (int v = 1; v + 1 < poly.Count; v++) foreach (Vertex add in new[] { poly[0], poly[v], poly[v + 1] }) { outP.Add(add.P); outT.Add(add.T); }
            }
        }
        outputPoints = outP.ToArray(); outputTexture = outT.ToArray();
    }
    /// <summary>
    /// A mesh vertex with its 3D position and its label texture coordinate.
    /// </summary>
    readonly struct Vertex { public readonly GeoPoint P; public readonly GeoPoint2D T; public Vertex(GeoPoint p, GeoPoint2D t) { P = p; T = t; } }
    /// <summary>
    /// One Sutherland–Hodgman step: Distance is positive inside the given side of the unit square,
    /// and starting from the last vertex covers the closing edge.
    /// </summary>
    static List<Vertex> Clip(List<Vertex> input, int edge)
    {
        double Distance(Vertex v) => edge switch { 0 => v.T.x, 1 => 1 - v.T.x, 2 => v.T.y, _ => 1 - v.T.y };
        var output = new List<Vertex>();
        Vertex a = input[^1]; double da = Distance(a);
        foreach (Vertex b in input)
        {
            double db = Distance(b);
            if ((da >= 0) != (db >= 0))
            {
                // k is where the edge crosses the boundary; for da=0.2 and db=-0.3, k=0.4.
                // Position and texture are interpolated linearly.
                double k = da / (da - db);
                output.Add(new(a.P + k * (b.P - a.P), new(a.T.x + k * (b.T.x - a.T.x), a.T.y + k * (b.T.y - a.T.y))));
            }
            if (db >= 0) output.Add(b);
            a = b; da = db;
        }
        return output;
    }
}
