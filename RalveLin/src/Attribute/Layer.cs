using System;
using System.Runtime.Serialization;

namespace RalveLin.Attribute
{
    /// <summary>
    /// A layer: objects on it take its colour, line width and pattern when theirs are "by layer".
    /// A locked layer's objects can't be selected or changed.
    /// </summary>
    [Serializable]
    public class Layer : INamedAttribute, IColorDef, ILineWidth, ILinePattern, ITransparency, ISerializable
    {
        /// <summary>The name of the layer every project has ("0").</summary>
        public const string ZeroLayerName = "0";

        private string name;
        private ColorDef colorDef;
        private LineWidth lineWidth;
        private LinePattern linePattern;
        private bool locked;
        private int transparency;
        private int displayOrder;
        [NonSerialized]
        private int? displayTransparencyOverride;

        /// <summary>
        /// Raised before a property is set, with the change that sets it back: the layer lists holding the layer note it
        /// in their projects' undo systems.
        /// </summary>
        [field: NonSerialized]
        public event Action<ReversibleChange> ChangingEvent;

        public Layer(string name)
        {
            this.name = name ?? string.Empty;
        }

        protected Layer(SerializationInfo info, StreamingContext context)
        {
            name = info.GetString("Name");
            colorDef = info.GetValue("ColorDef", typeof(ColorDef)) as ColorDef;
            lineWidth = info.GetValue("LineWidth", typeof(LineWidth)) as LineWidth;
            linePattern = info.GetValue("LinePattern", typeof(LinePattern)) as LinePattern;
            locked = info.GetBoolean("Locked");
            transparency = info.GetInt32("Transparency");
            displayOrder = info.GetInt32("DisplayOrder");
        }

        public string Name
        {
            get => name;
            set
            {
                ChangingEvent?.Invoke(new ReversibleChange(this, nameof(Name), name));
                name = value ?? string.Empty;
            }
        }

        public ColorDef ColorDef
        {
            get => colorDef;
            set
            {
                ChangingEvent?.Invoke(new ReversibleChange(this, nameof(ColorDef), colorDef));
                colorDef = value;
            }
        }

        public LineWidth LineWidth
        {
            get => lineWidth;
            set
            {
                ChangingEvent?.Invoke(new ReversibleChange(this, nameof(LineWidth), lineWidth));
                lineWidth = value;
            }
        }

        public LinePattern LinePattern
        {
            get => linePattern;
            set
            {
                ChangingEvent?.Invoke(new ReversibleChange(this, nameof(LinePattern), linePattern));
                linePattern = value;
            }
        }

        public bool Locked
        {
            get => locked;
            set
            {
                ChangingEvent?.Invoke(new ReversibleChange(this, nameof(Locked), locked));
                locked = value;
            }
        }

        /// <summary>0 (opaque) to 255 (invisible).</summary>
        public int Transparency
        {
            get => transparency;
            set
            {
                ChangingEvent?.Invoke(new ReversibleChange(this, nameof(Transparency), transparency));
                transparency = Math.Max(0, Math.Min(255, value));
            }
        }

        /// <summary>The transparency used for display: the override when one is set, else Transparency.</summary>
        public int EffectiveTransparency => displayTransparencyOverride ?? transparency;

        /// <summary>Sets (or with null clears) a display-only transparency; Transparency stays.</summary>
        public void SetDisplayTransparencyOverride(int? value)
        {
            displayTransparencyOverride = value.HasValue ? Math.Max(0, Math.Min(255, value.Value)) : (int?)null;
        }

        /// <summary>Layers with a lower order are painted first.</summary>
        public int DisplayOrder
        {
            get => displayOrder;
            set
            {
                ChangingEvent?.Invoke(new ReversibleChange(this, nameof(DisplayOrder), displayOrder));
                displayOrder = value;
            }
        }

        public bool IsZeroLayer => name == ZeroLayerName;

        void IColorDef.SetTopLevel(ColorDef newValue, bool overwriteChildNullColor) => colorDef = newValue;

        public Layer Clone()
        {
            return new Layer(name)
            {
                colorDef = colorDef,
                lineWidth = lineWidth,
                linePattern = linePattern,
                locked = locked,
                transparency = transparency,
                displayOrder = displayOrder
            };
        }

        /// <summary>
        /// Points colour, line width and pattern at the entries of the container's lists with the
        /// same names (the "by layer" markers stay).
        /// </summary>
        public void EnsureAttributeReferences(IAttributeListContainer container)
        {
            if (container == null) return;
            if (colorDef != null && colorDef.Source == ColorDef.ColorSource.fromObject)
                colorDef = container.ColorList.Find(colorDef.Name) ?? colorDef;
            if (lineWidth != null && !LineWidth.IsByLayer(lineWidth))
                lineWidth = container.LineWidthList.Find(lineWidth.Name) ?? lineWidth;
            if (linePattern != null && !LinePattern.IsByLayer(linePattern))
                linePattern = container.LinePatternList.Find(linePattern.Name) ?? linePattern;
        }

        public override string ToString() => name;

        public void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            info.AddValue("Name", name);
            info.AddValue("ColorDef", colorDef);
            info.AddValue("LineWidth", lineWidth);
            info.AddValue("LinePattern", linePattern);
            info.AddValue("Locked", locked);
            info.AddValue("Transparency", transparency);
            info.AddValue("DisplayOrder", displayOrder);
        }
    }
}
