using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using RalveLin.Actions;
using RalveLin.Attribute;
using RalveLin.GeoObject;
using RalveLin.Shapes;

namespace RalveLin
{
    /// <summary>
    /// One drawing view on the paper of a layout: a model seen through a projection, clipped to
    /// an area of the paper, with its own visible layers and drawing-view settings (base,
    /// projected, section or detail view).
    /// </summary>
    [Serializable]
    public partial class LayoutPatch
    {
        /// <summary>The visible layers (keys; the values are unused).</summary>
        public Hashtable visibleLayers = new Hashtable();

        private Layout layout;
        private Project project;
        [NonSerialized]
        private LayoutView view;

        public LayoutPatch(Model model, Projection projection, Border area)
        {
            Model = model;
            Projection = projection;
            Area = area;
            ShowFrame = true;
            ViewVisible = true;
            ShowDrawingHiddenLines = true;
            DrawingHiddenLineColor = Color.Gray;
            ProjectionMethod = LayoutProjectionMethod.ThirdAngle;
        }

        public Model Model { get; set; }
        public Projection Projection { get; set; }
        /// <summary>The area on the paper that shows the view (paper coordinates).</summary>
        public Border Area { get; set; }
        public bool ShowFrame { get; set; }
        /// <summary>The view content can't be moved inside its frame.</summary>
        public bool LockInnerMovement { get; set; }
        public bool ViewVisible { get; set; }
        public string Name { get; set; }

        /// <summary>Id of the drawing view (Guid.Empty: not a drawing view).</summary>
        public Guid DrawingViewId { get; private set; }
        /// <summary>Id of the view this one is projected from (Guid.Empty for a base view).</summary>
        public Guid ParentDrawingViewId { get; private set; }
        public LayoutDrawingViewKind DrawingViewKind { get; private set; }
        public LayoutProjectionMethod ProjectionMethod { get; private set; }

        public bool ShowDrawingHiddenLines { get; set; }
        public Color DrawingHiddenLineColor { get; set; }
        public LinePattern DrawingHiddenLinePattern { get; set; }

        /// <summary>A detail view shows a circle of its source enlarged.</summary>
        public bool IsDetailView { get; private set; }
        public GeoPoint2D DetailCenter { get; private set; }
        public double DetailRadius { get; private set; }

        /// <summary>The paper model that holds the associative annotations of this view.</summary>
        public Model AssociationPaperModel => layout?.PaperModel;

        public string SectionIdentifier { get; private set; }
        public GeoPoint[] SectionCenters { get; private set; }
        public GeoVector[] SectionNormals { get; private set; }
        public double[] SectionSliceStarts { get; private set; }
        public double[] SectionSliceEnds { get; private set; }
        public double SectionLabelHeight { get; private set; }
        public Angle SectionHatchAngle { get; private set; }
        public bool SectionSlicesAlongY { get; private set; }
        public ModOp[] SectionSliceTransforms { get; private set; }
        public bool AlignedSection { get; private set; }
        public int AlignedSectionReferenceIndex { get; private set; }

        /// <summary>Layers with no entry are hidden; a patch without any entry shows every layer.</summary>
        public bool IsLayerVisible(Layer layer)
        {
            return layer == null || visibleLayers.Count == 0 || visibleLayers.ContainsKey(layer);
        }

        /// <summary>Makes this patch a drawing view of the given kind.</summary>
        public void ConfigureDrawingView(LayoutDrawingViewKind kind, Guid viewId, Guid parentViewId, LayoutProjectionMethod projectionMethod)
        {
            DrawingViewKind = kind;
            DrawingViewId = viewId;
            ParentDrawingViewId = parentViewId;
            ProjectionMethod = projectionMethod;
        }

        public void SetDrawingViewName(string name)
        {
            Name = name;
        }

        /// <summary>Takes over how <paramref name="source"/> shows hidden lines and which layers it shows.</summary>
        public void CopyDrawingViewDisplayFrom(LayoutPatch source)
        {
            ShowDrawingHiddenLines = source.ShowDrawingHiddenLines;
            DrawingHiddenLineColor = source.DrawingHiddenLineColor;
            DrawingHiddenLinePattern = source.DrawingHiddenLinePattern;
            visibleLayers = (Hashtable)source.visibleLayers.Clone();
        }

        public void ConfigureDetailView(GeoPoint2D center, double radius)
        {
            IsDetailView = true;
            DetailCenter = center;
            DetailRadius = radius;
        }

        /// <summary>The cut line (legs with centres and normals) and the slice limits of a section view.</summary>
        public void ConfigureSectionView(string identifier, GeoPoint[] centers, GeoVector[] normals, double[] sliceStarts, double[] sliceEnds, double labelHeight)
        {
            SectionIdentifier = identifier;
            SectionCenters = centers;
            SectionNormals = normals;
            SectionSliceStarts = sliceStarts;
            SectionSliceEnds = sliceEnds;
            SectionLabelHeight = labelHeight;
        }

        public void ConfigureSectionHatchAngle(Angle angle)
        {
            SectionHatchAngle = angle;
        }

        public void ConfigureSectionSliceAxis(bool alongY)
        {
            SectionSlicesAlongY = alongY;
        }

        public void ConfigureSectionSliceTransforms(ModOp[] transforms)
        {
            SectionSliceTransforms = transforms;
        }

        public void ConfigureAlignedSection(bool aligned, int referenceIndex)
        {
            AlignedSection = aligned;
            AlignedSectionReferenceIndex = referenceIndex;
        }

        /// <summary>Ties the patch to its layout, project and view (after it was added or restored).</summary>
        public void Connect(Layout layout, Project project, LayoutView view)
        {
            this.layout = layout;
            this.project = project;
            this.view = view;
        }

        public void Disconnect(Project project)
        {
            if (!ReferenceEquals(this.project, project)) return;
            this.project = null;
            view = null;
        }

        /// <summary>
        /// True if the edge or curve is hidden (behind faces) in this view: only a hidden line view
        /// hides curves; a curve counts as hidden when its middle point lies behind a face of the
        /// view's model that does not bound it.
        /// </summary>
        public bool IsDrawingEdgeHidden(IGeoObject edgeObject)
        {
            if (Model == null || Projection == null || Projection.Display != Projection.DisplayMode.HiddenLines || !(edgeObject is ICurve curve)) return false;
            GeoVector toViewer = -Projection.Direction;
            GeoPoint middle = curve.PointAt(0.5);
            Edge edge = edgeObject.Owner as Edge;
            double tolerance = Math.Max(Precision.eps, Model.Extent.Size * 1e-7);
            foreach (Face face in ModelFaces())
            {
                if (edge != null && (face == edge.PrimaryFace || face == edge.SecondaryFace)) continue;
                foreach (GeoPoint p in face.GetLineIntersection(middle, toViewer))
                {
                    if ((p - middle) * toViewer > tolerance) return true;
                }
            }
            return false;
        }

        /// <summary>The visible faces of the view's model (of its solids, shells and faces).</summary>
        private IEnumerable<Face> ModelFaces()
        {
            foreach (IGeoObject go in Model)
            {
                if (!go.IsVisible || !IsLayerVisible(go.Layer)) continue;
                IEnumerable<Face> faces = go is Solid solid ? solid.Faces : go is Shell shell ? shell.Faces : go is Face face ? new[] { face } : new Face[0];
                foreach (Face f in faces) yield return f;
            }
        }

        /// <summary>
        /// The paper line width of a drawing edge of this view; this view sets no widths of its own
        /// (0), so every curve keeps its line width.
        /// </summary>
        public double GetDrawingEdgeWidth(IGeoObject edgeObject)
        {
            return 0.0;
        }

        /// <summary>The silhouettes of curved faces in this view's projection.</summary>
        internal IEnumerable<DrawingSilhouetteCurve> GetDrawingSilhouettes()
        {
            return DrawingSilhouetteBuilder.Build(Model, Projection, IsLayerVisible);
        }

        /// <summary>The circular contours (of cylinders seen along their axis) that circular dimensions can refer to.</summary>
        internal IEnumerable<DrawingSilhouetteCurve> GetCircularDimensionContours()
        {
            if (Projection == null) yield break;
            Plane plane = Projection.ProjectionPlane;
            foreach (DrawingSilhouetteCurve silhouette in GetDrawingSilhouettes())
            {
                if (silhouette.Curve?.GetProjectedCurve(plane) is Curve2D.Circle2D) yield return silhouette;
            }
        }
    }
}
