using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Printing;
using System.Linq;
using System.Reflection;

using RalveLin.Attribute;
using RalveLin.GeoObject;

namespace RalveLin
{
    /// <summary>
    /// The view of a Layout: the paper with its patches, shown in a canvas, printed and previewed.
    /// The paper lies in the XY plane (millimetres) and is seen from the top; each patch shows its
    /// model through the patch projection, whose placement maps the model onto the paper
    /// (paper = factor * projected + offset). Everything is painted through IPaintTo3D: on screen the
    /// canvas' painter, for bitmaps the renderer of the forms library (RalveLin.Forms.PaintToOpenGL).
    /// </summary>
    public partial class LayoutView : ViewBase, IView
    {
        public delegate void RepaintActionDelegate(IView view, IPaintTo3D paintTo3D);

        private readonly Project project;
        private readonly Dictionary<Layer, bool> paperLayerVisibility = new Dictionary<Layer, bool>();
        private bool placed;

        /// <summary>
        /// Maps paper coordinates (mm) to the window (pixels).
        /// </summary>
        public ModOp2D layoutToScreen;

        /// <summary>
        /// Called when the view is repainted, so that an action can paint its feedback.
        /// </summary>
        public event RepaintActionDelegate RepaintActionEvent;

        public LayoutView(Layout layout, Project project) : base(layout.PaperModel, new Projection(Projection.StandardProjection.FromTop))
        {
            Layout = layout;
            this.project = project;
            layoutToScreen = ModOp2D.Identity;
            SetPaintHandler(PaintBuffer.DrawingAspect.Background, (extent, view, paintTo3D) => PaintSheet(paintTo3D));
            SetPaintHandler(PaintBuffer.DrawingAspect.Action, (extent, view, paintTo3D) => RepaintActionEvent?.Invoke(this, paintTo3D));
        }

        public Layout Layout { get; }

        public new string Name
        {
            get { return Layout.Name; }
        }

        /// <summary>
        /// False for a paper layer that was switched off in this view.
        /// </summary>
        public override bool IsLayerVisible(Layer l)
        {
            return l == null || !paperLayerVisibility.TryGetValue(l, out bool visible) || visible;
        }

        public void SetPaperLayerVisibility(Layer layer, bool visible)
        {
            paperLayerVisibility[layer] = visible;
        }

        /// <summary>
        /// The patch (drawing view) an associative annotation of the paper belongs to, or null.
        /// </summary>
        private LayoutPatch OwningPatch(IGeoObject annotation)
        {
            Guid viewId = (annotation as Dimension)?.AssociativeDimension?.DrawingViewId ?? AssociativeCenterLineData.Read(annotation)?.ViewId ?? Guid.Empty;
            if (viewId == Guid.Empty) return null;
            return Layout.Patches.FirstOrDefault(p => p.DrawingViewId == viewId);
        }

        /// <summary>
        /// An annotation that belongs to a drawing view is shown only while that view is shown.
        /// </summary>
        public bool IsViewAnnotationVisible(IGeoObject annotation)
        {
            LayoutPatch patch = OwningPatch(annotation);
            return patch == null || patch.ViewVisible;
        }

        /// <summary>
        /// The annotations the detail views add to the paper: the circle (in paper coordinates) around
        /// the enlarged region of each shown detail view with a frame.
        /// </summary>
        public IEnumerable<IGeoObject> GetDetailAnnotations()
        {
            foreach (LayoutPatch patch in Layout.Patches)
            {
                if (!patch.IsDetailView || !patch.ViewVisible || !patch.ShowFrame || patch.DetailRadius <= 0.0) continue;
                Ellipse circle = Ellipse.Construct();
                circle.SetCirclePlaneCenterRadius(Plane.XYPlane, new GeoPoint(patch.DetailCenter.x, patch.DetailCenter.y, 0.0), patch.DetailRadius);
                yield return circle;
            }
        }

        /// <summary>
        /// The paper point under a window point.
        /// </summary>
        private GeoPoint2D PaperPoint(System.Drawing.Point mousePoint)
        {
            return Projection.WindowToProjection(mousePoint);
        }

        /// <summary>
        /// The planar faces of the patch's model under the mouse, nearest to the viewer first; faces seen
        /// face-on (normal along the viewing direction) are left out, as they only show the view again.
        /// </summary>
        public Face[] PickDrawingPlanarFaces(LayoutPatch patch, System.Drawing.Point mousePoint)
        {
            if (patch?.Model == null || patch.Projection == null) return new Face[0];
            patch.Projection.GetPlacement(out double factor, out double dx, out double dy);
            if (Math.Abs(factor) < Precision.eps) return new Face[0];
            GeoPoint2D paper = PaperPoint(mousePoint);
            GeoPoint2D center = new GeoPoint2D((paper.x - dx) / factor, (paper.y - dy) / factor);
            double radius = PickRadius * Projection.DeviceToWorldFactor / factor;
            Projection.PickArea area = new Projection.PickArea(patch.Projection, new BoundingRect(center.x - radius, center.y - radius, center.x + radius, center.y + radius));
            ModOp toView = patch.Projection.UnscaledProjection;
            List<Face> res = new List<Face>();
            foreach (IGeoObject go in patch.Model)
            {
                if (!go.IsVisible || !patch.IsLayerVisible(go.Layer)) continue;
                IEnumerable<Face> faces = go is Solid solid ? solid.Faces : go is Shell shell ? shell.Faces : go is Face face ? new[] { face } : new Face[0];
                res.AddRange(faces.Where(f => f.Surface is PlaneSurface plane && !Precision.SameDirection(plane.Normal, patch.Projection.Direction, true) && f.HitTest(area, false)));
            }
            // the nearest to the viewer: the largest depth along the viewing direction of the patch
            return res.OrderByDescending(f => (toView * f.GetExtent(0.0).GetCenter()).z).ToArray();
        }

        /// <summary>
        /// Paints the edges (model objects of the patch) highlighted, through the patch's placement.
        /// </summary>
        public void PaintDrawingEdgeSelection(LayoutPatch patch, IEnumerable<IGeoObject> edges, Color? color, IPaintTo3D paintTo3D)
        {
            if (patch?.Projection == null || edges == null || paintTo3D == null) return;
            PatchPaint paint = new PatchPaint(paintTo3D, patch.Projection);
            paintTo3D.PushState();
            paintTo3D.UseZBuffer(false);
            paintTo3D.SetColor(color ?? paintTo3D.SelectColor);
            foreach (IGeoObject edge in edges) edge?.PaintTo3D(paint);
            paintTo3D.PopState();
        }

        /// <summary>
        /// Moves the associative dimensions of the patch's drawing view onto the current model edges.
        /// </summary>
        public void UpdateAssociativeDimensionsForPatch(LayoutPatch patch, bool notify)
        {
            if (patch?.Model == null || patch.DrawingViewId == Guid.Empty) return;
            Dictionary<Guid, Edge> edges = AssociativeDimensionSupport.BuildEdgeLookup(patch.Model);
            foreach (Dimension dimension in Layout.PaperModel.OfType<Dimension>().ToArray())
            {
                if (dimension.AssociativeDimension?.DrawingViewId == patch.DrawingViewId) AssociativeDimensionSupport.Update(patch, dimension, edges, notify);
            }
            if (notify) InvalidateAll();
        }

        /// <summary>
        /// Rebuilds the display after the layout changed.
        /// </summary>
        public void Refresh()
        {
            InvalidateAll();
        }

        public void Repaint()
        {
            InvalidateAll();
        }

        /// <summary>
        /// Paints the sheet: the white paper with its edge, the patches (the models through their
        /// projections, on the patch's visible layers, with the patch frame) and the detail
        /// annotations. The paper's own objects follow as the model of this view.
        /// </summary>
        private void PaintSheet(IPaintTo3D paintTo3D)
        {
            double w = Layout.PaperWidth, h = Layout.PaperHeight;
            GeoPoint[] corners = { new GeoPoint(0, 0, 0), new GeoPoint(w, 0, 0), new GeoPoint(w, h, 0), new GeoPoint(0, h, 0) };
            paintTo3D.PushState();
            paintTo3D.UseZBuffer(false);
            paintTo3D.SetColor(Color.White);
            paintTo3D.Triangle(corners, Enumerable.Repeat(GeoVector.ZAxis, 4).ToArray(), new[] { 0, 1, 2, 0, 2, 3 });
            paintTo3D.SetColor(Color.Gray);
            paintTo3D.Polyline(corners[0], corners[1], corners[2], corners[3], corners[0]);
            paintTo3D.PopState();
            foreach (LayoutPatch patch in Layout.Patches)
            {
                if (!patch.ViewVisible || patch.Model == null || patch.Projection == null) continue;
                Shapes.Border clip = patch.IsDetailView ? Shapes.Border.MakeCircle(patch.DetailCenter, patch.DetailRadius) : patch.Area;
                PatchPaint paint = new PatchPaint(paintTo3D, patch.Projection, clip?.Extent);
                paintTo3D.PushState();
                // only a shaded view fills the faces; wireframe and hidden line views show the lines of
                // their 2D export (without hidden edges and seams, with the silhouettes), on the paper
                if (patch.Projection.Display != Projection.DisplayMode.Shaded)
                {
                    paintTo3D.PaintFaces(PaintTo3D.PaintMode.CurvesOnly);
                    Model lines = new Model();
                    Actions.Layout2DExportOperations.AddPatch(Layout, patch, lines, new Actions.Layout2DExportStatistics());
                    foreach (IGeoObject go in lines) go.PaintTo3D(paintTo3D);
                }
                else
                {
                    foreach (IGeoObject go in patch.Model)
                    {
                        if (go.IsVisible && patch.IsLayerVisible(go.Layer)) go.PaintTo3D(paint);
                    }
                }
                paintTo3D.PopState();
                if (patch.ShowFrame && patch.Area != null && !patch.IsDetailView)
                {
                    paintTo3D.PushState();
                    paintTo3D.UseZBuffer(false);
                    paintTo3D.SetColor(Color.DarkGray);
                    GeoPoint2D[] vertices = patch.Area.Vertices;
                    if (vertices.Length > 1) paintTo3D.Polyline(vertices.Concat(new[] { vertices[0] }).Select(v => new GeoPoint(v.x, v.y, 0.0)).ToArray());
                    paintTo3D.PopState();
                }
            }
            foreach (IGeoObject annotation in GetDetailAnnotations()) annotation.PaintTo3D(paintTo3D);
        }

        /// <summary>
        /// The placement of the paper in the window (layoutToScreen) follows the projection, which
        /// zooming and scrolling change.
        /// </summary>
        private void SyncLayoutToScreen()
        {
            Projection.GetPlacement(out double factor, out double dx, out double dy);
            layoutToScreen = new ModOp2D(factor, 0.0, dx, 0.0, -factor, dy);
        }

        /// <summary>
        /// Shows the whole paper, <paramref name="factor"/> times the tight fit (1.1: 10 % margin).
        /// </summary>
        public override void ZoomTotal(double factor)
        {
            Rectangle display = DisplayRectangle;
            if (display.Width <= 0 || display.Height <= 0) return;
            PlacePaper(Projection, display, factor);
            placed = true;
            SyncLayoutToScreen();
            InvalidateAll();
        }

        private void PlacePaper(Projection projection, Rectangle display, double margin)
        {
            double w = Math.Max(Layout.PaperWidth, Precision.eps), h = Math.Max(Layout.PaperHeight, Precision.eps);
            double f = Math.Min(display.Width / w, display.Height / h) / Math.Max(margin, Precision.eps);
            projection.SetPlacement(f, display.Left + display.Width / 2.0 - f * w / 2.0, display.Top + display.Height / 2.0 + f * h / 2.0);
        }

        public override void OnPaint(System.Windows.Forms.PaintEventArgs e)
        {
            if (!placed) ZoomTotal(1.1);
            SyncLayoutToScreen();
            base.OnPaint(e);
        }

        public override void OnSizeChanged(Rectangle oldRectangle)
        {
            if (!placed || oldRectangle.Width <= 0 || oldRectangle.Height <= 0) ZoomTotal(1.1);
        }

        /// <summary>
        /// Prints the paper onto the pages of the document: one page, the paper from the top left of
        /// the printable area at its real size.
        /// </summary>
        public void Print(PrintDocument document)
        {
            PrintPageEventHandler printPage = (sender, e) =>
            {
                // page units are hundredths of an inch
                float width = (float)(Layout.PaperWidth / 25.4 * 100.0), height = (float)(Layout.PaperHeight / 25.4 * 100.0);
                double dpi = Math.Min(300.0, Math.Max(96.0, e.Graphics.DpiX));
                using (Bitmap page = CreatePreviewBitmap((int)Math.Ceiling(Layout.PaperWidth / 25.4 * dpi), (int)Math.Ceiling(Layout.PaperHeight / 25.4 * dpi)))
                    e.Graphics.DrawImage(page, new RectangleF(0, 0, width, height));
                e.HasMorePages = false;
            };
            document.PrintPage += printPage;
            try
            {
                document.Print();
            }
            finally
            {
                document.PrintPage -= printPage;
            }
        }

        /// <summary>
        /// The paper painted into a new bitmap, fitted and centred, through the forms library's renderer.
        /// </summary>
        public Bitmap CreatePreviewBitmap(int width, int height)
        {
            Bitmap res = new Bitmap(Math.Max(1, width), Math.Max(1, height));
            Projection projection = new Projection(Projection.StandardProjection.FromTop);
            PlacePaper(projection, new Rectangle(0, 0, res.Width, res.Height), 1.0);
            object painter = CreateBitmapPainter(res, projection);
            try
            {
                Invoke(painter, "Clear", Color.White);
                IPaintTo3D paintTo3D = (IPaintTo3D)painter;
                PaintSheet(paintTo3D);
                foreach (IGeoObject go in Layout.PaperModel)
                {
                    if (go.IsVisible && IsLayerVisible(go.Layer) && IsViewAnnotationVisible(go)) go.PaintTo3D(paintTo3D);
                }
                Invoke(painter, "FinishPaint");
            }
            finally
            {
                (painter as IDisposable)?.Dispose();
            }
            return res;
        }

        /// <summary>
        /// The bitmap renderer of the forms library (which the kernel does not reference): its
        /// PaintToOpenGL(Bitmap, double) painter with the projection set.
        /// </summary>
        private static object CreateBitmapPainter(Bitmap bitmap, Projection projection)
        {
            Type type = Type.GetType("RalveLin.Forms.PaintToOpenGL, RalveLin.Forms", false)
                ?? throw new InvalidOperationException("The renderer RalveLin.Forms.PaintToOpenGL is not available.");
            object painter = Activator.CreateInstance(type, bitmap, 0.0);
            type.GetProperty("Projection").SetValue(painter, projection);
            return painter;
        }

        private static void Invoke(object target, string method, params object[] arguments)
        {
            target.GetType().GetMethod(method, arguments.Select(a => a.GetType()).ToArray())?.Invoke(target, arguments);
        }

        /// <summary>
        /// Paints the objects of a patch's model onto the paper: every point goes through the patch
        /// projection and its placement (paper = factor * projected + offset); the depth along the
        /// viewing direction stays as z.
        /// </summary>
        private sealed class PatchPaint : IPaintTo3D
        {
            private readonly IPaintTo3D target;
            private readonly ModOp toPaper;
            private readonly double factor;
            private readonly BoundingRect? clip;

            public PatchPaint(IPaintTo3D target, Projection projection, BoundingRect? clip = null)
            {
                this.target = target;
                this.clip = clip;
                projection.GetPlacement(out factor, out double dx, out double dy);
                toPaper = new ModOp(factor, 0, 0, dx, 0, factor, 0, dy, 0, 0, factor, 0) * projection.UnscaledProjection;
            }

            private GeoPoint[] Map(GeoPoint[] points) => points?.Select(p => toPaper * p).ToArray();

            public bool PaintSurfaces => target.PaintSurfaces;
            public bool PaintEdges => target.PaintEdges;
            public bool PaintSurfaceEdges { get => target.PaintSurfaceEdges; set => target.PaintSurfaceEdges = value; }
            public bool UseLineWidth { get => target.UseLineWidth; set => target.UseLineWidth = value; }
            public bool SelectMode { get => target.SelectMode; set => target.SelectMode = value; }
            public Color SelectColor { get => target.SelectColor; set => target.SelectColor = value; }
            public bool TriangulateText => target.TriangulateText;
            public double PixelToWorld => target.PixelToWorld / Math.Max(Math.Abs(factor), Precision.eps);
            public void SetColor(Color color, int lockColor = 0) => target.SetColor(color, lockColor);
            public void SetLineWidth(LineWidth lineWidth) => target.SetLineWidth(lineWidth);
            public void SetLinePattern(LinePattern pattern, int lockLinePattern = 0) => target.SetLinePattern(pattern, lockLinePattern);
            public void Polyline(params GeoPoint[] points)
            {
                GeoPoint[] mapped = Map(points);
                if (!clip.HasValue || mapped == null)
                {
                    target.Polyline(mapped);
                    return;
                }
                // the pieces of the polyline inside the patch's frame
                List<GeoPoint> piece = new List<GeoPoint>();
                for (int i = 0; i + 1 < mapped.Length; ++i)
                {
                    GeoPoint a = mapped[i], b = mapped[i + 1];
                    if (ClipSegment(clip.Value, ref a, ref b))
                    {
                        if (piece.Count == 0 || (piece[piece.Count - 1] | a) > 0.0) Flush(piece);
                        if (piece.Count == 0) piece.Add(a);
                        piece.Add(b);
                        if ((b | mapped[i + 1]) > 0.0) Flush(piece);
                    }
                    else Flush(piece);
                }
                Flush(piece);
            }

            private void Flush(List<GeoPoint> piece)
            {
                if (piece.Count > 1) target.Polyline(piece.ToArray());
                piece.Clear();
            }

            /// <summary>
            /// Cuts the segment to the rectangle (Liang-Barsky); false if nothing of it is inside.
            /// </summary>
            private static bool ClipSegment(BoundingRect r, ref GeoPoint a, ref GeoPoint b)
            {
                double t0 = 0.0, t1 = 1.0;
                GeoVector d = b - a;
                double[] p = { -d.x, d.x, -d.y, d.y }, q = { a.x - r.Left, r.Right - a.x, a.y - r.Bottom, r.Top - a.y };
                for (int i = 0; i < 4; ++i)
                {
                    if (p[i] == 0.0)
                    {
                        if (q[i] < 0.0) return false;
                        continue;
                    }
                    double t = q[i] / p[i];
                    if (p[i] < 0.0) t0 = Math.Max(t0, t);
                    else t1 = Math.Min(t1, t);
                    if (t0 > t1) return false;
                }
                GeoPoint start = a + t0 * d;
                b = a + t1 * d;
                a = start;
                return true;
            }
            public void Line2D(int sx, int sy, int ex, int ey) => target.Line2D(sx, sy, ex, ey);
            public void Line2D(PointF p1, PointF p2) => target.Line2D(p1, p2);
            public void Points(GeoPoint[] points, float size, PointSymbol pointSymbol) => target.Points(Map(points), size, pointSymbol);
            public void RectangularBitmap(Bitmap bitmap, GeoPoint location, GeoVector directionWidth, GeoVector directionHeight)
            {
                GeoPoint origin = toPaper * location;
                target.RectangularBitmap(bitmap, origin, toPaper * (location + directionWidth) - origin, toPaper * (location + directionHeight) - origin);
            }
            public void Triangle(GeoPoint[] vertex, GeoVector[] normals, int[] indextriples)
            {
                GeoPoint[] mapped = Map(vertex);
                // triangles wholly outside the patch's frame are left out
                if (clip.HasValue && mapped != null && !mapped.Any(v => clip.Value.Contains(new GeoPoint2D(v.x, v.y)))) return;
                target.Triangle(mapped, normals?.Select(n => toPaper * n).ToArray(), indextriples);
            }
            public void PreparePointSymbol(PointSymbol pointSymbol) => target.PreparePointSymbol(pointSymbol);
            public void PaintFaces(PaintTo3D.PaintMode paintMode) => target.PaintFaces(paintMode);
            public void UseZBuffer(bool use) => target.UseZBuffer(use);
            public void WriteToZBuffer(bool write) => target.WriteToZBuffer(write);
            public void Blending(bool on) => target.Blending(on);
            public void PushState() => target.PushState();
            public void PopState() => target.PopState();
            public void OpenList(string name = null) => target.OpenList(name);
            public IPaintTo3DList CloseList() => target.CloseList();
            public void List(IPaintTo3DList paintThisList) => target.List(paintThisList);
        }
    }
}
