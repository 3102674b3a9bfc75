using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.Attribute;
using RalveLin.UserInterface;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// The common base of the GeoObjects: owner, layer, style, user data, visibility, the change
    /// events and the copying of attributes. Geometry, extent, hit test and painting are given by
    /// each object.
    /// </summary>
    [Serializable]
    public abstract partial class IGeoObjectImpl : IGeoObject
    {
        /// <summary>
        /// Brackets a change of the object: WillChangeEvent at construction, DidChangeEvent at Dispose.
        /// The undo step copies the saved geometry back.
        /// </summary>
        public class Changing : IDisposable
        {
            private readonly IGeoObjectImpl geoObject;
            private readonly GeoObjectChange change;

            public Changing(IGeoObjectImpl geoObject) : this(geoObject, "CopyGeometry")
            {
            }

            public Changing(IGeoObjectImpl geoObject, string methodOrPropertyName)
            {
                this.geoObject = geoObject;
                bool listened = geoObject.HasChangeListeners;
                change = new GeoObjectChange(geoObject, listened ? geoObject.Clone() : null, methodOrPropertyName);
                geoObject.FireWillChange(change);
            }

            public void Dispose()
            {
                geoObject.FireDidChange(change);
            }
        }

        /// <summary>
        /// Brackets the change of an attribute (a property): the undo step sets the old value again.
        /// </summary>
        public class ChangingAttribute : IDisposable
        {
            private readonly IGeoObjectImpl geoObject;
            private readonly GeoObjectChange change;

            public ChangingAttribute(IGeoObjectImpl geoObject, string propertyName, object oldValue)
            {
                this.geoObject = geoObject;
                change = new GeoObjectChange(geoObject, propertyName, oldValue);
                geoObject.FireWillChange(change);
            }

            public void Dispose()
            {
                geoObject.FireDidChange(change);
            }
        }

        private IGeoObjectOwner owner;
        private Layer layer;
        private Style style;
        private UserData userData;
        private bool isVisible = true;
        private bool isVisibleInDocument = true;
        private BlockOverlapLineMode blockOverlapTreatment;

        [field: NonSerialized]
        public event ChangeDelegate WillChangeEvent;
        [field: NonSerialized]
        public event ChangeDelegate DidChangeEvent;

        protected IGeoObjectImpl()
        {
        }

        private bool HasChangeListeners => WillChangeEvent != null || DidChangeEvent != null;

        protected void FireWillChange(GeoObjectChange change) => WillChangeEvent?.Invoke(this, change);

        protected void FireDidChange(GeoObjectChange change) => DidChangeEvent?.Invoke(this, change);

        public virtual IGeoObjectOwner Owner
        {
            get => owner;
            set => owner = value;
        }

        public virtual Layer Layer
        {
            get => layer;
            set
            {
                if (ReferenceEquals(layer, value)) return;
                using (new ChangingAttribute(this, "Layer", layer)) { layer = value; }
            }
        }

        public virtual Style Style
        {
            get => style;
            set
            {
                if (ReferenceEquals(style, value)) return;
                using (new ChangingAttribute(this, "Style", style)) { style = value; }
            }
        }

        public UserData UserData => userData ??= new UserData();

        /// <summary>Sets a user data value (null removes it) as an undoable change: undo sets the old value again.</summary>
        public void SetUserDataValue(string name, object value)
        {
            object old = userData?.GetData(name);
            using (new ChangingAttribute(this, nameof(RestoreUserDataValue), new KeyValuePair<string, object>(name, old)))
            {
                if (value == null) UserData.RemoveUserData(name);
                else UserData[name] = value;
            }
        }

        internal void RestoreUserDataValue(KeyValuePair<string, object> entry) => SetUserDataValue(entry.Key, entry.Value);

        public virtual bool IsVisible
        {
            get => isVisible;
            set => isVisible = value;
        }

        /// <summary>False for objects that a dynamic block's visibility state hides.</summary>
        public bool IsVisibleInDocument
        {
            get => isVisibleInDocument;
            set => isVisibleInDocument = value;
        }

        public BlockOverlapLineMode BlockOverlapTreatment
        {
            get => blockOverlapTreatment;
            set => blockOverlapTreatment = value;
        }

        public virtual INamedAttribute[] Attributes
        {
            get
            {
                List<INamedAttribute> result = new List<INamedAttribute>();
                if (layer != null) result.Add(layer);
                if (style != null) result.Add(style);
                if (this is IColorDef colorDef && colorDef.ColorDef != null) result.Add(colorDef.ColorDef);
                if (this is ILineWidth lineWidth && lineWidth.LineWidth != null) result.Add(lineWidth.LineWidth);
                if (this is ILinePattern linePattern && linePattern.LinePattern != null) result.Add(linePattern.LinePattern);
                return result.ToArray();
            }
        }

        public virtual string Description => GetType().Name;

        public abstract IGeoObject Clone();
        public abstract void CopyGeometry(IGeoObject toCopyFrom);
        public abstract void Modify(ModOp m);
        public abstract BoundingCube GetBoundingCube();

        /// <summary>Copies layer, style, colour, line width, pattern and visibility from the other object.</summary>
        public virtual void CopyAttributes(IGeoObject toCopyFrom)
        {
            if (toCopyFrom == null) return;
            layer = toCopyFrom.Layer;
            style = toCopyFrom.Style;
            isVisible = toCopyFrom.IsVisible;
            if (this is IColorDef colorDef && toCopyFrom is IColorDef otherColorDef) colorDef.ColorDef = otherColorDef.ColorDef;
            if (this is ILineWidth lineWidth && toCopyFrom is ILineWidth otherLineWidth) lineWidth.LineWidth = otherLineWidth.LineWidth;
            if (this is ILinePattern linePattern && toCopyFrom is ILinePattern otherLinePattern) linePattern.LinePattern = otherLinePattern.LinePattern;
            if (this is ITransparency transparency && toCopyFrom is ITransparency otherTransparency) transparency.Transparency = otherTransparency.Transparency;
            if (toCopyFrom is IGeoObjectImpl other) blockOverlapTreatment = other.blockOverlapTreatment;
            if (toCopyFrom is IGeoObjectImpl source && source != this && source.userData != null) UserData.CloneFrom(source.userData);
        }

        /// <summary>The extent in 3D, enlarged by precision.</summary>
        public virtual BoundingCube GetExtent(double precision)
        {
            BoundingCube result = GetBoundingCube();
            if (precision > 0.0 && !result.IsEmpty) result.Expand(precision);
            return result;
        }

        /// <summary>The extent in the projection plane; by default the projected corners of the bounding cube.</summary>
        public virtual BoundingRect GetExtent(Projection projection, ExtentPrecision extentPrecision)
        {
            BoundingRect result = BoundingRect.EmptyBoundingRect;
            BoundingCube cube = GetBoundingCube();
            if (cube.IsEmpty) return result;
            foreach (GeoPoint corner in cube.Points) result.MinMax(projection.ProjectUnscaled(corner));
            return result;
        }

        /// <summary>
        /// Curves are tested by their polygon, objects made of parts (children or the decomposition) by their parts,
        /// anything else by its extent.
        /// </summary>
        public virtual bool HitTest(ref BoundingCube cube, double precision)
        {
            if (this is ICurve curve)
            {
                BoundingCube box = cube;
                box.Expand(precision);
                GeoPoint[] points = CurvePoints(curve, precision > 0.0 ? precision / 2.0 : DefaultCurveError(curve));
                if (points.Length == 1) return box.Contains(points[0]);
                for (int i = 1; i < points.Length; i++) if (SegmentHitsCube(points[i - 1], points[i], box)) return true;
                return false;
            }
            IEnumerable<IGeoObject> parts = Parts();
            if (parts != null)
            {
                foreach (IGeoObject part in parts) if (part.HitTest(ref cube, precision)) return true;
                return false;
            }
            return GetExtent(precision).Interferes(cube);
        }

        /// <summary>
        /// With <paramref name="onlyInside"/> the whole object must lie in the rectangle (of the unscaled projection
        /// plane), otherwise touching it is enough.
        /// </summary>
        public virtual bool HitTest(Projection projection, BoundingRect rect, bool onlyInside)
        {
            if (this is ICurve curve)
            {
                double maxError = Math.Min(rect.Width, rect.Height) / 20.0;
                GeoPoint[] points = CurvePoints(curve, maxError > 0.0 ? maxError : DefaultCurveError(curve));
                GeoPoint2D[] projected = new GeoPoint2D[points.Length];
                for (int i = 0; i < points.Length; i++) projected[i] = projection.ProjectUnscaled(points[i]);
                if (onlyInside) return projected.All(p => rect.Contains(p));
                if (projected.Length == 1) return rect.Contains(projected[0]);
                for (int i = 1; i < projected.Length; i++) if (SegmentHitsRect(projected[i - 1], projected[i], rect)) return true;
                return false;
            }
            IEnumerable<IGeoObject> parts = Parts();
            if (parts != null)
            {
                bool any = false;
                foreach (IGeoObject part in parts)
                {
                    bool hit = part.HitTest(projection, rect, onlyInside);
                    if (onlyInside && !hit) return false;
                    if (!onlyInside && hit) return true;
                    any = true;
                }
                return onlyInside && any;
            }
            BoundingRect extent = GetExtent(projection, ExtentPrecision.Raw);
            if (extent.IsEmpty()) return false;
            return onlyInside ? rect.Contains(extent) : rect.Interferes(extent);
        }

        /// <summary>The parallel pick prism is the rectangle of the unscaled projection plane.</summary>
        public virtual bool HitTest(Projection.PickArea area, bool onlyInside) => HitTest(area.Projection, area.Area, onlyInside);

        /// <summary>The position of the object along the ray (fromHere, direction); MaxValue when it is not hit.</summary>
        public virtual double Position(GeoPoint fromHere, GeoVector direction, double precision)
        {
            if (direction.IsNullVector()) return double.MaxValue;
            GeoVector unit = direction.Normalized;
            if (this is ICurve curve)
            {
                double maxError = precision > 0.0 ? precision / 2.0 : DefaultCurveError(curve);
                GeoPoint[] points = CurvePoints(curve, maxError);
                double best = double.MaxValue, bestDistance = double.MaxValue;
                for (int i = 0; i < points.Length; i++)
                {
                    // the point of the segment [i-1, i] (or the single point) closest to the ray
                    GeoPoint onCurve = points[i];
                    if (i > 0)
                    {
                        GeoVector segment = points[i] - points[i - 1];
                        if (!segment.IsNullVector())
                        {
                            Geometry.DistLL(points[i - 1], segment, fromHere, unit, out double par, out double _);
                            onCurve = points[i - 1] + Math.Max(0.0, Math.Min(1.0, par)) * segment;
                        }
                    }
                    double along = (onCurve - fromHere) * unit;
                    double distance = Geometry.DistPL(onCurve, fromHere, unit);
                    if (distance < bestDistance - Precision.eps || (Math.Abs(distance - bestDistance) <= Precision.eps && along < best))
                    {
                        bestDistance = distance;
                        best = along;
                    }
                }
                if (precision > 0.0 && bestDistance > precision + maxError) return double.MaxValue;
                return best;
            }
            IEnumerable<IGeoObject> parts = Parts();
            if (parts != null)
            {
                double result = double.MaxValue;
                foreach (IGeoObject part in parts) result = Math.Min(result, part.Position(fromHere, direction, precision));
                return result;
            }
            BoundingCube extent = GetBoundingCube();
            if (extent.IsEmpty) return double.MaxValue;
            return (extent.GetCenter() - fromHere) * unit;
        }

        /// <summary>The children, or else the decomposition; null for an object without parts.</summary>
        private IEnumerable<IGeoObject> Parts()
        {
            if (NumChildren > 0)
            {
                IGeoObject[] children = new IGeoObject[NumChildren];
                for (int i = 0; i < children.Length; i++) children[i] = Child(i);
                return children;
            }
            GeoObjectList decomposed = Decompose();
            if (decomposed == null || decomposed.Count == 0 || decomposed.Any(part => ReferenceEquals(part, this))) return null;
            return decomposed;
        }

        /// <summary>A chord error of a thousandth of the curve's size.</summary>
        private static double DefaultCurveError(ICurve curve)
        {
            double size = curve.GetExtent().Size;
            return size > 0.0 ? size * 1e-3 : Precision.eps;
        }

        /// <summary>
        /// Points along the curve whose chords stay within <paramref name="maxError"/> of it: the intervals between the
        /// curve's save positions (vertices, knots) and the quarters, each halved while its middle point lies further
        /// from the chord (at most ten times).
        /// </summary>
        internal static GeoPoint[] CurvePoints(ICurve curve, double maxError)
        {
            List<GeoPoint> result = new List<GeoPoint> { curve.PointAt(0.0) };
            if (curve.Length <= Precision.eps) return result.ToArray();
            SortedSet<double> positions = new SortedSet<double> { 0.0, 0.25, 0.5, 0.75, 1.0 };
            foreach (double position in curve.GetSavePositions() ?? new double[0])
            {
                if (position > 0.0 && position < 1.0) positions.Add(position);
            }
            double start = 0.0;
            foreach (double end in positions)
            {
                if (end - start <= 1e-12) continue;
                AddCurvePoints(curve, start, result[result.Count - 1], end, curve.PointAt(end), maxError, 10, result);
                start = end;
            }
            return result.ToArray();
        }

        private static void AddCurvePoints(ICurve curve, double start, GeoPoint startPoint, double end, GeoPoint endPoint, double maxError, int depth, List<GeoPoint> result)
        {
            double middle = (start + end) / 2.0;
            GeoPoint middlePoint = curve.PointAt(middle);
            if (depth > 0 && Geometry.DistPL(middlePoint, startPoint, endPoint) > maxError)
            {
                AddCurvePoints(curve, start, startPoint, middle, middlePoint, maxError, depth - 1, result);
                AddCurvePoints(curve, middle, middlePoint, end, endPoint, maxError, depth - 1, result);
            }
            else result.Add(endPoint);
        }

        /// <summary>Whether the segment touches the box (the segment clipped by the three slabs).</summary>
        private static bool SegmentHitsCube(GeoPoint a, GeoPoint b, BoundingCube box)
        {
            double t0 = 0.0, t1 = 1.0;
            return Clip(b.x - a.x, a.x, box.Xmin, box.Xmax, ref t0, ref t1) && Clip(b.y - a.y, a.y, box.Ymin, box.Ymax, ref t0, ref t1) && Clip(b.z - a.z, a.z, box.Zmin, box.Zmax, ref t0, ref t1);
        }

        /// <summary>Whether the segment touches the rectangle.</summary>
        internal static bool SegmentHitsRect(GeoPoint2D a, GeoPoint2D b, BoundingRect rect)
        {
            double t0 = 0.0, t1 = 1.0;
            return Clip(b.x - a.x, a.x, rect.Left, rect.Right, ref t0, ref t1) && Clip(b.y - a.y, a.y, rect.Bottom, rect.Top, ref t0, ref t1);
        }

        /// <summary>Narrows [t0, t1] to the part of start + t * delta between min and max; false when nothing is left.</summary>
        private static bool Clip(double delta, double start, double min, double max, ref double t0, ref double t1)
        {
            if (Math.Abs(delta) < 1e-300) return start >= min && start <= max;
            double ta = (min - start) / delta, tb = (max - start) / delta;
            if (ta > tb) (ta, tb) = (tb, ta);
            t0 = Math.Max(t0, ta);
            t1 = Math.Min(t1, tb);
            return t0 <= t1;
        }

        public virtual bool HasChildren() => NumChildren > 0;

        public virtual int NumChildren => 0;

        public virtual IGeoObject Child(int index) => throw new ArgumentOutOfRangeException(nameof(index));

        /// <summary>The simpler objects this object consists of; null when it can't be decomposed.</summary>
        public virtual GeoObjectList Decompose() => null;

        public virtual bool HasValidData() => true;

        /// <summary>Points the attributes (and those of the children) at the entries of the container's lists with the same names; a copy of a layer the
        /// container lacks is added to its layer list (not to the visible layers of its views), a line pattern it lacks to its pattern list.</summary>
        public virtual void UpdateAttributes(IAttributeListContainer alc)
        {
            if (alc == null) return;
            if (layer != null)
            {
                Layer own = alc.LayerList.Find(layer.Name);
                if (own != null) layer = own;
                else
                {
                    // a copy, pointed at the container's entries: the layer may belong to the drawing the object was copied from
                    layer = layer.Clone();
                    alc.LayerList.Add(layer);
                    if (layer.LinePattern != null && !LinePattern.IsByLayer(layer.LinePattern) && alc.LinePatternList.Find(layer.LinePattern.Name) == null)
                        alc.LinePatternList.Add(layer.LinePattern);
                    layer.EnsureAttributeReferences(alc);
                }
            }
            if (style != null) style = alc.StyleList.Find(style.Name) ?? style;
            if (this is IColorDef colorDef && colorDef.ColorDef != null && colorDef.ColorDef.Source == ColorDef.ColorSource.fromObject)
                colorDef.ColorDef = alc.ColorList.Find(colorDef.ColorDef.Name) ?? colorDef.ColorDef;
            if (this is ILineWidth lineWidth && lineWidth.LineWidth != null && !LineWidth.IsByLayer(lineWidth.LineWidth))
                lineWidth.LineWidth = alc.LineWidthList.Find(lineWidth.LineWidth.Name) ?? lineWidth.LineWidth;
            if (this is ILinePattern linePattern && linePattern.LinePattern != null && !LinePattern.IsByLayer(linePattern.LinePattern))
            {
                LinePattern own = alc.LinePatternList.Find(linePattern.LinePattern.Name);
                if (own != null) linePattern.LinePattern = own;
                else alc.LinePatternList.Add(linePattern.LinePattern);
            }
            for (int i = 0; i < NumChildren; i++) Child(i).UpdateAttributes(alc);
        }

        public virtual void PrePaintTo3D(IPaintTo3D paintTo3D)
        {
        }

        /// <summary>
        /// Curves paint their polygon (to a pixel) in their colour, line width and pattern (by layer resolved),
        /// objects made of parts paint the parts.
        /// </summary>
        public virtual void PaintTo3D(IPaintTo3D paintTo3D)
        {
            if (this is ICurve curve)
            {
                if (!paintTo3D.PaintEdges) return;
                SetPaintAttributes(paintTo3D);
                double maxError = paintTo3D.PixelToWorld > 0.0 ? paintTo3D.PixelToWorld : DefaultCurveError(curve);
                paintTo3D.Polyline(CurvePoints(curve, maxError));
                return;
            }
            IEnumerable<IGeoObject> parts = Parts();
            if (parts == null) return;
            foreach (IGeoObject part in parts) part.PaintTo3D(paintTo3D);
        }

        /// <summary>
        /// Sets the colour, line width and pattern of this object (by layer or by block resolved) for painting. Without
        /// a colour (none of its own nor of its layer), and in the CAD foreground colour, it is painted in the foreground
        /// colour of the target (Color.Empty), not in the colour of what was painted before.
        /// </summary>
        protected void SetPaintAttributes(IPaintTo3D paintTo3D)
        {
            if (this is IColorDef colorDef) SetPaintColor(paintTo3D, colorDef.ColorDef);
            if (this is ILineWidth lineWidth && paintTo3D.UseLineWidth) paintTo3D.SetLineWidth(LayerAttributeResolver.ResolveLineWidth(this, lineWidth.LineWidth));
            if (this is ILinePattern linePattern) paintTo3D.SetLinePattern(LayerAttributeResolver.ResolveLinePattern(this, linePattern.LinePattern));
        }

        protected void SetPaintColor(IPaintTo3D paintTo3D, ColorDef colorDef)
        {
            ColorDef color = LayerAttributeResolver.ResolveColor(this, colorDef);
            paintTo3D.SetColor(color == null || color.IsCadForegroundColor ? System.Drawing.Color.Empty : color.Color);
        }

        /// <summary>Adds this object to the display lists of its layer (as a curve).</summary>
        public virtual void PaintTo3DList(IPaintTo3D paintTo3D, ICategorizedDislayLists lists)
        {
            lists.Add(layer, false, true, this);
        }

        public virtual void PrepareDisplayList(double precision)
        {
        }

        public virtual void FindSnapPoint(SnapPointFinder spf)
        {
        }

        public virtual IPropertyEntry GetShowProperties(IFrame frame) => null;

        /// <summary>Writes the common attributes; derived objects add their data.</summary>
        public virtual void GetObjectData(IJsonWriteData data)
        {
            if (layer != null) data.AddProperty("Layer", layer);
            if (style != null) data.AddProperty("Style", style);
            if (userData != null) data.AddProperty("UserData", userData);
            if (!isVisible) data.AddProperty("IsVisible", isVisible);
        }

        public virtual void SetObjectData(IJsonReadData data)
        {
            layer = data.GetPropertyOrDefault<Layer>("Layer");
            style = data.GetPropertyOrDefault<Style>("Style");
            userData = data.GetPropertyOrDefault<UserData>("UserData");
            isVisible = !data.HasProperty("IsVisible") || data.GetProperty<bool>("IsVisible");
        }
    }
}
