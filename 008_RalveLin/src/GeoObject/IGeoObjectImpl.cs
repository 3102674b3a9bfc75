using System;
using System.Collections.Generic;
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
    public abstract class IGeoObjectImpl : IGeoObject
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

        /// <summary>Sets a user data value (null removes it) as an undoable change.</summary>
        public void SetUserDataValue(string name, object value)
        {
            object old = userData?.GetData(name);
            using (new ChangingAttribute(this, "UserData", old))
            {
                if (value == null) UserData.RemoveUserData(name);
                else UserData[name] = value;
            }
        }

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

        public virtual bool HitTest(ref BoundingCube cube, double precision)
        {
            throw new NotImplementedException();
        }

        public virtual bool HitTest(Projection projection, BoundingRect rect, bool onlyInside)
        {
            throw new NotImplementedException();
        }

        public virtual bool HitTest(Projection.PickArea area, bool onlyInside)
        {
            throw new NotImplementedException();
        }

        /// <summary>The position of the object along the ray (fromHere, direction); MaxValue when it is not hit.</summary>
        public virtual double Position(GeoPoint fromHere, GeoVector direction, double precision)
        {
            throw new NotImplementedException();
        }

        public virtual bool HasChildren() => NumChildren > 0;

        public virtual int NumChildren => 0;

        public virtual IGeoObject Child(int index) => throw new ArgumentOutOfRangeException(nameof(index));

        /// <summary>The simpler objects this object consists of; null when it can't be decomposed.</summary>
        public virtual GeoObjectList Decompose() => null;

        public virtual bool HasValidData() => true;

        /// <summary>Points the attributes at the entries of the container's lists with the same names.</summary>
        public virtual void UpdateAttributes(IAttributeListContainer alc)
        {
            if (alc == null) return;
            if (layer != null) layer = alc.LayerList.Find(layer.Name) ?? layer;
            if (style != null) style = alc.StyleList.Find(style.Name) ?? style;
            if (this is IColorDef colorDef && colorDef.ColorDef != null && colorDef.ColorDef.Source == ColorDef.ColorSource.fromObject)
                colorDef.ColorDef = alc.ColorList.Find(colorDef.ColorDef.Name) ?? colorDef.ColorDef;
            if (this is ILineWidth lineWidth && lineWidth.LineWidth != null && !LineWidth.IsByLayer(lineWidth.LineWidth))
                lineWidth.LineWidth = alc.LineWidthList.Find(lineWidth.LineWidth.Name) ?? lineWidth.LineWidth;
            if (this is ILinePattern linePattern && linePattern.LinePattern != null && !LinePattern.IsByLayer(linePattern.LinePattern))
                linePattern.LinePattern = alc.LinePatternList.Find(linePattern.LinePattern.Name) ?? linePattern.LinePattern;
            for (int i = 0; i < NumChildren; i++) Child(i).UpdateAttributes(alc);
        }

        public virtual void PrePaintTo3D(IPaintTo3D paintTo3D)
        {
        }

        public virtual void PaintTo3D(IPaintTo3D paintTo3D)
        {
            throw new NotImplementedException();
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
