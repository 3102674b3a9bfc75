using System;
using System.Runtime.Serialization;

namespace RalveLin.Attribute
{
    /// <summary>
    /// A named line width. Scale tells how Width is measured: in world units, in device pixels,
    /// in millimetres on the paper (layout) or independent of the zoom.
    /// </summary>
    [Serializable]
    public class LineWidth : INamedAttribute, ISerializable, IObjectReference
    {
        public enum Scaling
        {
            World,
            Device,
            Layout,
            FixedOnPaper,
            ZoomInvariant,
            WorldScale = World,
            DeviceScale = Device,
            LayoutScale = Layout
        }

        private string name;
        private double width;
        private Scaling scale;

        private static LineWidth lwFromLayer;

        public LineWidth()
        {
            name = string.Empty;
            scale = Scaling.Layout;
        }

        public LineWidth(string name, double width) : this()
        {
            this.name = name ?? string.Empty;
            this.width = width;
        }

        protected LineWidth(SerializationInfo info, StreamingContext context)
        {
            name = info.GetString("Name");
            width = info.GetDouble("Width");
            scale = (Scaling)info.GetValue("Scale", typeof(Scaling));
        }

        /// <summary>The line width that stands for "by layer".</summary>
        public static LineWidth LWfromLayer => lwFromLayer ??= new LineWidth("(by layer)", 0.0);

        public static bool IsByLayer(LineWidth lineWidth) => ReferenceEquals(lineWidth, LWfromLayer);

        /// <summary>A "by layer" width read from a file is the one <see cref="LWfromLayer"/>, not a copy of it.</summary>
        public object GetRealObject(StreamingContext context) => name == LWfromLayer.Name ? LWfromLayer : this;

        public string Name
        {
            get => name;
            set => name = value ?? string.Empty;
        }

        public double Width
        {
            get => width;
            set => width = value;
        }

        public Scaling Scale
        {
            get => scale;
            set => scale = value;
        }

        public LineWidth Clone() => new LineWidth(name, width) { scale = scale };

        public override string ToString() => name;

        /// <summary>
        /// Reads a line width stored under the given key; missing keys give null.
        /// </summary>
        public static LineWidth Read(string key, SerializationInfo info, StreamingContext context)
        {
            try
            {
                return info.GetValue(key, typeof(LineWidth)) as LineWidth;
            }
            catch (SerializationException)
            {
                return null;
            }
        }

        public void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            info.AddValue("Name", name);
            info.AddValue("Width", width);
            info.AddValue("Scale", scale, typeof(Scaling));
        }
    }
}
