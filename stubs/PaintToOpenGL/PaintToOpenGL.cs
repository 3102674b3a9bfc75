// Stand-in for the OpenGL renderer of RalveLin.Forms (PaintToOpenGL), which is not rebuilt here.
// It paints the same IPaintTo3D calls with System.Drawing into a bitmap: the projection comes from the
// view, lines and polylines are drawn with the current pen, triangles are filled (flat shaded) and painted
// far to near (the depth order stands in for the z-buffer), points get their symbols, bitmaps are mapped onto
// their parallelogram and surface labels onto their triangles, Color.Empty paints in the contrast to the
// background, the state stack keeps colour, width, pattern and buffer flags, and display lists are recorded
// call lists that List replays.
// A clip plane (the live section) cuts away the parts of triangles, lines and points on the side of its normal.
// On screen the canvas shows the bitmap this painter fills; PaintToBitmap paints a model view offscreen.
// Compiled into RalveLin.Forms (a Compile link in RalveLin.Forms/RalveLin.Forms.csproj).
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using RalveLin.Attribute;
using RalveLin.GeoObject;

namespace RalveLin.Forms
{
    public class PaintToOpenGL : IPaintTo3D, ISurfaceLabelPainter, IDisposable
    {
        private sealed class State
        {
            public Color Color = Color.Black;
            public bool ColorLocked, PatternLocked;
            public float Width = 1f;
            public float[] Dash;
            public bool UseZBuffer = true, WriteZBuffer = true, Blending;
            public PaintTo3D.PaintMode PaintMode = PaintTo3D.PaintMode.All;
            public State Clone() => (State)MemberwiseClone();
        }

        /// <summary>A display list: the calls made between OpenList and CloseList, replayed by List.</summary>
        private sealed class RecordedList : IPaintTo3DList
        {
            public readonly List<Action<PaintToOpenGL>> Calls = new List<Action<PaintToOpenGL>>();
            public string Name { get; set; }
            public void Dispose() => Calls.Clear();
        }

        /// <summary>A primitive waiting for the depth sort (painted far to near in FinishPaint).</summary>
        private struct Deferred
        {
            public double Depth;
            public int Order;
            public Action<Graphics> Paint;
        }

        private Bitmap bitmap;
        private Graphics graphics;
        private readonly bool ownsBitmap;
        private State state = new State();
        private readonly Stack<State> stateStack = new Stack<State>();
        private readonly Stack<RecordedList> recording = new Stack<RecordedList>();
        private readonly List<Deferred> deferred = new List<Deferred>();
        private int order;
        private float defaultWidth = 1f;
        private GeoPoint[] faceVertices;
        private int[] faceTriangles;

        /// <summary>Paints into <paramref name="target"/> (the caller keeps it).</summary>
        public PaintToOpenGL(Bitmap target, double precision)
        {
            bitmap = target;
            Precision = precision;
            graphics = Graphics.FromImage(bitmap);
            graphics.SmoothingMode = SmoothingMode.AntiAlias;
        }

        /// <summary>An on-screen painter: <see cref="Resize"/> makes its back buffer, the canvas shows it.</summary>
        public PaintToOpenGL()
        {
            ownsBitmap = true;
        }

        public Projection Projection { get; set; }
        public double Precision { get; set; }
        public double PixelsPerMillimeter { get; set; }
        public Color Background { get; set; } = Color.White;
        public Bitmap Bitmap => bitmap;
        /// <summary>What lies on the side of this plane's normal is not painted (null: nothing is cut away).</summary>
        public Plane? ClipPlane { get; set; }

        public bool PaintSurfaces => true;
        public bool PaintEdges => true;
        public bool PaintSurfaceEdges { get; set; } = true;
        public bool UseLineWidth { get; set; }
        public bool SelectMode { get; set; }
        public Color SelectColor { get; set; } = Color.Yellow;
        public bool TriangulateText => true;
        public double PixelToWorld => Projection == null || Projection.WorldToDeviceFactor == 0 ? 1.0 : Projection.DeviceToWorldFactor;

        /// <summary>Makes the back buffer of the on-screen painter fit the control.</summary>
        public void Resize(int width, int height)
        {
            width = Math.Max(1, width); height = Math.Max(1, height);
            if (bitmap != null && bitmap.Width == width && bitmap.Height == height) return;
            graphics?.Dispose();
            if (ownsBitmap) bitmap?.Dispose();
            bitmap = new Bitmap(width, height);
            graphics = Graphics.FromImage(bitmap);
            graphics.SmoothingMode = SmoothingMode.AntiAlias;
        }

        /// <summary>There is no rendering context to switch; the painter is always ready.</summary>
        public void MakeCurrent() { }

        /// <summary>Starts a new picture: clears to the background and resets the state.</summary>
        public void Clear(Color background)
        {
            Background = background;
            graphics.Clear(background);
            deferred.Clear();
            stateStack.Clear();
            state = new State { Color = PaintTo3D.GetContrastAvoidColor(background) };
        }

        /// <summary>The width in pixels of lines before SetLineWidth is called.</summary>
        public void SetDefaultLineWidth(double pixels)
        {
            defaultWidth = state.Width = (float)Math.Max(1.0, pixels);
        }

        /// <summary>Paints what waits for the depth order (far first).</summary>
        public void FinishPaint()
        {
            foreach (Deferred d in deferred.OrderBy(d => d.Depth).ThenBy(d => d.Order)) d.Paint(graphics);
            deferred.Clear();
            graphics.Flush();
        }

        public void Dispose()
        {
            graphics?.Dispose();
            graphics = null;
            if (ownsBitmap) bitmap?.Dispose();
            bitmap = null;
        }

        private bool Record(Action<PaintToOpenGL> call)
        {
            if (recording.Count == 0) return false;
            recording.Peek().Calls.Add(call);
            return true;
        }

        private Color CurrentColor => SelectMode ? SelectColor : state.Color;

        private Pen MakePen()
        {
            Pen pen = new Pen(CurrentColor, state.Width);
            if (state.Dash != null) pen.DashPattern = state.Dash;
            return pen;
        }

        private double Depth(GeoPoint p) => Projection == null ? 0.0 : (Projection.UnscaledProjection * p).z;

        private PointF ToWindow(GeoPoint p) => Projection == null ? new PointF((float)p.x, (float)p.y) : Projection.ProjectF(p);

        private bool IsCut(GeoPoint p) => ClipPlane.HasValue && ClipPlane.Value.Distance(p) > RalveLin.Precision.eps;

        /// <summary>Cuts the segment at the clip plane to the part that is kept (false: nothing is kept).</summary>
        private bool Clip(ref GeoPoint a, ref GeoPoint b)
        {
            if (IsCut(a) == IsCut(b)) return !IsCut(a);
            double da = ClipPlane.Value.Distance(a), db = ClipPlane.Value.Distance(b);
            GeoPoint x = a + (da / (da - db)) * (b - a);
            if (IsCut(a)) a = x; else b = x;
            return true;
        }

        /// <summary>The part of the polygon that is kept by the clip plane.</summary>
        private GeoPoint[] Clip(GeoPoint[] polygon)
        {
            List<GeoPoint> res = new List<GeoPoint>();
            for (int i = 0; i < polygon.Length; i++)
            {
                GeoPoint a = polygon[i], b = polygon[(i + 1) % polygon.Length];
                if (!Clip(ref a, ref b)) continue;
                res.Add(a);
                if (IsCut(polygon[(i + 1) % polygon.Length])) res.Add(b);
            }
            return res.ToArray();
        }

        /// <summary>Paints now (overlay) or after the depth sort, as the z-buffer state says.</summary>
        private void Emit(double depth, Action<Graphics> paint)
        {
            if (state.UseZBuffer && Projection != null) deferred.Add(new Deferred { Depth = depth, Order = order++, Paint = paint });
            else paint(graphics);
        }

        public void SetColor(Color color, int lockColor = 0)
        {
            if (Record(p => p.SetColor(color, lockColor))) return;
            if (state.ColorLocked && lockColor == 0) return;
            state.Color = color.IsEmpty ? PaintTo3D.GetContrastAvoidColor(Background) : color;
            state.ColorLocked = lockColor != 0;
        }

        public void SetLineWidth(LineWidth lineWidth)
        {
            if (Record(p => p.SetLineWidth(lineWidth))) return;
            double w = defaultWidth;
            if (lineWidth != null && UseLineWidth && PixelsPerMillimeter > 0) w = lineWidth.Width * PixelsPerMillimeter;
            state.Width = (float)Math.Max(1.0, w);
        }

        public void SetLinePattern(LinePattern pattern, int lockLinePattern = 0)
        {
            if (Record(p => p.SetLinePattern(pattern, lockLinePattern))) return;
            if (state.PatternLocked && lockLinePattern == 0) return;
            state.PatternLocked = lockLinePattern != 0;
            if (pattern == null || pattern.Pattern == null || pattern.Pattern.Length == 0) { state.Dash = null; return; }
            double scale = PixelsPerMillimeter > 0 ? PixelsPerMillimeter : 4.0;
            state.Dash = pattern.Pattern.Select(v => (float)Math.Max(1.0, Math.Abs(v) * scale / state.Width)).ToArray();
            if (state.Dash.Length % 2 == 1) state.Dash = state.Dash.Concat(state.Dash).ToArray();
        }

        public void Polyline(params GeoPoint[] points)
        {
            if (Record(p => p.Polyline(points))) return;
            if (points == null || points.Length < 2 || state.PaintMode == PaintTo3D.PaintMode.FacesOnly) return;
            Pen pen = MakePen();
            if (state.Dash != null && !points.Any(IsCut))
            {
                // a dashed polyline is one stroke: its dashes run on from segment to segment (as a GL line strip's stipple does)
                PointF[] window = points.Select(ToWindow).ToArray();
                double depth = points.Max(Depth);
                Emit(depth + 1e-6 * (1 + Math.Abs(depth)), g => g.DrawLines(pen, window));
                return;
            }
            for (int i = 0; i < points.Length - 1; i++)
            {
                GeoPoint s = points[i], e = points[i + 1];
                if (!Clip(ref s, ref e)) continue;
                PointF a = ToWindow(s), b = ToWindow(e);
                // a small bias towards the viewer keeps edges visible on the faces they bound
                Emit(Math.Max(Depth(s), Depth(e)) + 1e-6 * (1 + Math.Abs(Depth(s))), g => g.DrawLine(pen, a, b));
            }
        }

        public void Line2D(int sx, int sy, int ex, int ey)
        {
            Line2D(new PointF(sx, sy), new PointF(ex, ey));
        }

        public void Line2D(PointF p1, PointF p2)
        {
            if (Record(p => p.Line2D(p1, p2))) return;
            using (Pen pen = MakePen()) graphics.DrawLine(pen, p1, p2);
        }

        public void Points(GeoPoint[] points, float size, PointSymbol pointSymbol)
        {
            if (Record(p => p.Points(points, size, pointSymbol))) return;
            if (points == null || state.PaintMode == PaintTo3D.PaintMode.FacesOnly) return;
            Pen pen = MakePen();
            float r = Math.Max(1f, size / 2f);
            foreach (GeoPoint point in points.Where(p => !IsCut(p)))
            {
                PointF c = ToWindow(point);
                Emit(Depth(point) + 1e-6, g => PaintSymbol(g, pen, c, r, pointSymbol));
            }
        }

        private static void PaintSymbol(Graphics g, Pen pen, PointF c, float r, PointSymbol symbol)
        {
            if (symbol == PointSymbol.Empty || symbol.HasFlag(PointSymbol.Dot)) g.FillRectangle(new SolidBrush(pen.Color), c.X - 1, c.Y - 1, 2, 2);
            if (symbol.HasFlag(PointSymbol.Plus)) { g.DrawLine(pen, c.X - r, c.Y, c.X + r, c.Y); g.DrawLine(pen, c.X, c.Y - r, c.X, c.Y + r); }
            if (symbol.HasFlag(PointSymbol.Cross)) { g.DrawLine(pen, c.X - r, c.Y - r, c.X + r, c.Y + r); g.DrawLine(pen, c.X - r, c.Y + r, c.X + r, c.Y - r); }
            if (symbol.HasFlag(PointSymbol.Line)) g.DrawLine(pen, c.X - r, c.Y, c.X + r, c.Y);
            if (symbol.HasFlag(PointSymbol.Square) || symbol.HasFlag(PointSymbol.Select)) g.DrawRectangle(pen, c.X - r, c.Y - r, 2 * r, 2 * r);
            if (symbol.HasFlag(PointSymbol.Circle)) g.DrawEllipse(pen, c.X - r, c.Y - r, 2 * r, 2 * r);
        }

        public void Triangle(GeoPoint[] vertex, GeoVector[] normals, int[] indextriples)
        {
            if (Record(p => p.Triangle(vertex, normals, indextriples))) return;
            if (vertex == null || indextriples == null || state.PaintMode == PaintTo3D.PaintMode.CurvesOnly || state.PaintMode == PaintTo3D.PaintMode.Annotations) return;
            faceVertices = vertex;
            faceTriangles = indextriples;
            Color baseColor = CurrentColor;
            GeoVector view = Projection != null ? Projection.Direction : new GeoVector(0, 0, -1);
            for (int i = 0; i + 2 < indextriples.Length; i += 3)
            {
                int i0 = indextriples[i], i1 = indextriples[i + 1], i2 = indextriples[i + 2];
                GeoPoint[] kept = Clip(new[] { vertex[i0], vertex[i1], vertex[i2] });
                if (kept.Length < 3) continue;
                PointF[] corners = kept.Select(ToWindow).ToArray();
                GeoVector n = normals != null && normals.Length > Math.Max(i0, Math.Max(i1, i2)) ? normals[i0] + normals[i1] + normals[i2] : (vertex[i1] - vertex[i0]) ^ (vertex[i2] - vertex[i0]);
                double light = 1.0;
                if (!n.IsNullVector()) light = 0.45 + 0.55 * Math.Abs(n.Normalized * view.Normalized);
                int alpha = state.Blending ? baseColor.A : 255;
                Color shaded = Color.FromArgb(alpha, (int)(baseColor.R * light), (int)(baseColor.G * light), (int)(baseColor.B * light));
                double depth = kept.Average(Depth);
                Emit(depth, g => { using (SolidBrush b = new SolidBrush(shaded)) g.FillPolygon(b, corners); });
            }
        }

        /// <summary>The label's bitmap mapped onto each of its triangles (on the face they lie on: painted after it, as the edges are).</summary>
        public void SurfaceLabel(Bitmap pixels, GeoPoint[] points, GeoPoint2D[] textureCoordinates, int[] indices)
        {
            if (Record(p => p.SurfaceLabel(pixels, points, textureCoordinates, indices))) return;
            if (pixels == null || state.PaintMode == PaintTo3D.PaintMode.CurvesOnly || state.PaintMode == PaintTo3D.PaintMode.Annotations) return;
            for (int i = 0; i + 2 < indices.Length; i += 3)
            {
                int[] t = { indices[i], indices[i + 1], indices[i + 2] };
                GeoPoint[] triangle = t.Select(k => points[k]).ToArray();
                PointF[] corners = triangle.Select(ToWindow).ToArray();
                GeoPoint2D[] uv = t.Select(k => textureCoordinates[k]).ToArray();
                // the clip plane cuts the label as it cuts the face
                PointF[] kept = Clip(triangle).Select(ToWindow).ToArray();
                if (kept.Length < 3) continue;
                // seen edge-on the whole picture would shrink below a pixel: nothing to show (and a singular mapping would
                // spoil the drawing surface)
                if (Math.Abs((corners[1].X - corners[0].X) * (corners[2].Y - corners[0].Y) - (corners[1].Y - corners[0].Y) * (corners[2].X - corners[0].X))
                    < Math.Abs((uv[1].x - uv[0].x) * (uv[2].y - uv[0].y) - (uv[1].y - uv[0].y) * (uv[2].x - uv[0].x))) continue;
                double depth = Math.Max(triangle.Max(Depth), FaceDepthAt(new GeoPoint(triangle)));
                Emit(depth + 1e-6 * (1 + Math.Abs(depth)), g =>
                {
                    GraphicsState saved = g.Save();
                    using (GraphicsPath path = new GraphicsPath()) { path.AddPolygon(kept); g.SetClip(path, CombineMode.Intersect); }
                    SurfaceLabelPrinting.DrawTriangle(g, pixels, corners, uv);
                    g.Restore(saved);
                });
            }
        }

        /// <summary>The depth by which the triangle painted last that <paramref name="p"/> lies on (the least excess of the
        /// areas p makes with its sides over its own area) is sorted, so that a label is painted after its face.</summary>
        private double FaceDepthAt(GeoPoint p)
        {
            double least = double.MaxValue, depth = double.MinValue;
            for (int i = 0; faceTriangles != null && i + 2 < faceTriangles.Length; i += 3)
            {
                GeoPoint a = faceVertices[faceTriangles[i]], b = faceVertices[faceTriangles[i + 1]], c = faceVertices[faceTriangles[i + 2]];
                double excess = ((a - p) ^ (b - p)).Length + ((b - p) ^ (c - p)).Length + ((c - p) ^ (a - p)).Length - ((b - a) ^ (c - a)).Length;
                if (excess < least)
                {
                    least = excess;
                    depth = (Depth(a) + Depth(b) + Depth(c)) / 3.0;
                }
            }
            return depth;
        }

        /// <summary>The bitmap mapped onto the projected parallelogram (not in the faces-only pass: a picture is listed with the curves).</summary>
        public void RectangularBitmap(Bitmap image, GeoPoint location, GeoVector directionWidth, GeoVector directionHeight)
        {
            if (Record(p => p.RectangularBitmap(image, location, directionWidth, directionHeight))) return;
            if (image == null || state.PaintMode == PaintTo3D.PaintMode.FacesOnly) return;
            GeoPoint upperLeft = location + directionHeight;
            PointF[] target = { ToWindow(upperLeft), ToWindow(upperLeft + directionWidth), ToWindow(location) };
            // seen edge-on there is nothing to show (and a singular mapping would spoil the drawing surface)
            if (Math.Abs((target[1].X - target[0].X) * (target[2].Y - target[0].Y) - (target[1].Y - target[0].Y) * (target[2].X - target[0].X)) < 1.0) return;
            double depth = (Depth(location) + Depth(upperLeft + directionWidth)) / 2.0;
            Emit(depth, g => g.DrawImage(image, target));
        }

        public void PreparePointSymbol(PointSymbol pointSymbol) { }

        public void PaintFaces(PaintTo3D.PaintMode paintMode)
        {
            if (Record(p => p.PaintFaces(paintMode))) return;
            state.PaintMode = paintMode;
        }

        public void UseZBuffer(bool use)
        {
            if (Record(p => p.UseZBuffer(use))) return;
            state.UseZBuffer = use;
        }

        public void WriteToZBuffer(bool write)
        {
            if (Record(p => p.WriteToZBuffer(write))) return;
            state.WriteZBuffer = write;
        }

        public void Blending(bool on)
        {
            if (Record(p => p.Blending(on))) return;
            state.Blending = on;
        }

        public void PushState()
        {
            if (Record(p => p.PushState())) return;
            stateStack.Push(state.Clone());
        }

        public void PopState()
        {
            if (Record(p => p.PopState())) return;
            if (stateStack.Count > 0) state = stateStack.Pop();
        }

        public void OpenList(string name = null)
        {
            recording.Push(new RecordedList { Name = name });
        }

        public IPaintTo3DList CloseList()
        {
            return recording.Count > 0 ? recording.Pop() : null;
        }

        public void List(IPaintTo3DList paintThisList)
        {
            if (Record(p => p.List(paintThisList))) return;
            if (paintThisList is RecordedList list) foreach (Action<PaintToOpenGL> call in list.Calls.ToArray()) call(this);
        }

        /// <summary>
        /// Paints the model of <paramref name="view"/> into a new bitmap. The model is fitted into the bitmap
        /// with <paramref name="margin"/> (1.1: 10 % border), or placed with <paramref name="placementFactor"/>
        /// (pixels per world unit) when it is positive, moved by the offsets (pixels). Line widths are scaled with
        /// <paramref name="pixelsPerMillimeter"/> when it is positive (else one pixel), and
        /// <paramref name="defaultLineWidth"/> (mm) is used for objects without one.
        /// </summary>
        public static Bitmap PaintToBitmap(ModelView view, int width, int height, double margin, double placementFactor, Color? background,
            double pixelsPerMillimeter, double defaultLineWidth, double offsetX, double offsetY, bool showDrawingPlane, double drawingPlaneSize, double precision)
        {
            Bitmap result = new Bitmap(Math.Max(1, width), Math.Max(1, height));
            Projection projection = view.Projection.Clone();
            BoundingCube extent = view.Model?.Extent ?? BoundingCube.EmptyBoundingCube;
            Place(projection, extent, result.Width, result.Height, margin, placementFactor, offsetX, offsetY);
            Color back = background ?? view.BackgroundColor;
            using (PaintToOpenGL paint = new PaintToOpenGL(result, precision) { Projection = projection, PixelsPerMillimeter = pixelsPerMillimeter, UseLineWidth = pixelsPerMillimeter > 0 })
            {
                paint.Clear(back);
                if (pixelsPerMillimeter > 0 && defaultLineWidth > 0) paint.SetDefaultLineWidth(defaultLineWidth * pixelsPerMillimeter);
                if (view.Model != null) foreach (IGeoObject go in view.Model) if (go.Layer == null || view.IsLayerVisible(go.Layer)) go.PaintTo3D(paint);
                paint.FinishPaint();
            }
            return result;
        }

        /// <summary>Paints <paramref name="objects"/> seen along <paramref name="direction"/> into a new image (fitted, white background
        /// unless <paramref name="background"/> is given).</summary>
        public static Image PaintToBitmap(GeoObjectList objects, GeoVector direction, int width, int height, Color? background)
        {
            Bitmap result = new Bitmap(Math.Max(1, width), Math.Max(1, height));
            GeoVector up = Math.Abs(direction.Normalized * GeoVector.ZAxis) > 0.99 ? GeoVector.YAxis : GeoVector.ZAxis;
            Projection projection = new Projection(direction, up);
            BoundingCube extent = BoundingCube.EmptyBoundingCube;
            foreach (IGeoObject go in objects) extent.MinMax(go.GetExtent(0.0));
            Place(projection, extent, result.Width, result.Height, 1.1, 0.0, 0.0, 0.0);
            using (PaintToOpenGL paint = new PaintToOpenGL(result, 0.0) { Projection = projection })
            {
                paint.Clear(background ?? Color.White);
                foreach (IGeoObject go in objects) go.PaintTo3D(paint);
                paint.FinishPaint();
            }
            return result;
        }

        /// <summary>Fits <paramref name="extent"/> into a width x height picture (or uses the given factor) and moves it by the offsets.</summary>
        internal static void Place(Projection projection, BoundingCube extent, int width, int height, double margin, double placementFactor, double offsetX, double offsetY)
        {
            BoundingRect rect = BoundingRect.EmptyBoundingRect;
            if (!extent.IsEmpty) foreach (GeoPoint p in extent.Points) rect.MinMax(projection.ProjectUnscaled(p));
            if (rect.IsEmpty()) rect = new BoundingRect(-1, -1, 1, 1);
            double w = Math.Max(rect.Width, RalveLin.Precision.eps), h = Math.Max(rect.Height, RalveLin.Precision.eps);
            double f = placementFactor > 0 ? placementFactor : Math.Min(width / w, height / h) / Math.Max(Math.Abs(margin), RalveLin.Precision.eps);
            double cx = (rect.Left + rect.Right) / 2.0, cy = (rect.Bottom + rect.Top) / 2.0;
            projection.SetPlacement(f, width / 2.0 - f * cx + offsetX, height / 2.0 + f * cy + offsetY);
        }
    }
}
