using System;
using System.Linq;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// Binds a dimension on the paper to the model edges of a drawing view, so that it follows
    /// changes of the model.
    /// </summary>
    [Serializable]
    public class AssociativeDimensionData
    {
        public Guid DrawingViewId { get; set; }
        public AssociativeDimensionKind Kind { get; set; }
        public AssociativeDimensionAnchor[] Anchors { get; set; }
        /// <summary>From the centre of the anchors to the dimension line reference point.</summary>
        public GeoVector ReferenceOffset { get; set; }
        /// <summary>0: horizontal, 1: vertical, 2: along the measured points.</summary>
        public int LinearDirectionMode { get; set; }
        public GeoVector ReferenceDirection { get; set; }
        public double ReferenceExtra { get; set; }
        public double MeasurementScaleFactor { get; set; } = 1.0;

        /// <summary>A copy with copied anchors.</summary>
        public AssociativeDimensionData Clone()
        {
            AssociativeDimensionData clone = (AssociativeDimensionData)MemberwiseClone();
            clone.Anchors = Anchors?.Select(a => a?.Clone()).ToArray();
            return clone;
        }
    }
}
