using System;
using System.Runtime.Serialization;

namespace RalveLin.Attribute
{
    /// <summary>
    /// A named dash pattern: alternating stroke and gap lengths. An empty pattern is a solid line.
    /// </summary>
    [Serializable]
    public class LinePattern : INamedAttribute, ISerializable, IObjectReference
    {
        public enum Scaling
        {
            World,
            Device,
            Layout,
            WorldScale = World,
            DeviceScale = Device,
            LayoutScale = Layout
        }

        private string name;
        private double[] pattern;
        private Scaling scale;

        private static LinePattern lpFromLayer;

        public LinePattern()
        {
            name = string.Empty;
            pattern = new double[0];
            scale = Scaling.World;
        }

        public LinePattern(string name, params double[] pattern) : this()
        {
            this.name = name ?? string.Empty;
            this.pattern = pattern ?? new double[0];
        }

        protected LinePattern(SerializationInfo info, StreamingContext context)
        {
            name = info.GetString("Name");
            pattern = (double[])info.GetValue("Pattern", typeof(double[])) ?? new double[0];
            scale = (Scaling)info.GetValue("Scale", typeof(Scaling));
        }

        /// <summary>The line pattern that stands for "by layer".</summary>
        public static LinePattern LPfromLayer => lpFromLayer ??= new LinePattern("(by layer)");

        public static bool IsByLayer(LinePattern linePattern) => ReferenceEquals(linePattern, LPfromLayer);

        /// <summary>A "by layer" pattern read from a file is the one <see cref="LPfromLayer"/>, not a copy of it.</summary>
        public object GetRealObject(StreamingContext context) => name == LPfromLayer.Name ? LPfromLayer : this;

        public string Name
        {
            get => name;
            set => name = value ?? string.Empty;
        }

        public double[] Pattern
        {
            get => pattern;
            set => pattern = value ?? new double[0];
        }

        public Scaling Scale
        {
            get => scale;
            set => scale = value;
        }

        /// <summary>True for an unbroken line (no strokes and gaps).</summary>
        public bool Solid => pattern.Length == 0;

        public LinePattern Clone() => new LinePattern(name, (double[])pattern.Clone()) { scale = scale };

        public override string ToString() => name;

        /// <summary>
        /// Reads a line pattern stored under the given key; missing keys give null.
        /// </summary>
        public static LinePattern Read(string key, SerializationInfo info, StreamingContext context)
        {
            try
            {
                return info.GetValue(key, typeof(LinePattern)) as LinePattern;
            }
            catch (SerializationException)
            {
                return null;
            }
        }

        public void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            info.AddValue("Name", name);
            info.AddValue("Pattern", pattern, typeof(double[]));
            info.AddValue("Scale", scale, typeof(Scaling));
        }
    }
}
