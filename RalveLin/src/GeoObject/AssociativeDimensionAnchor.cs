using System;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// A point of a model edge (by its drawing id) that an associative dimension is bound to.
    /// </summary>
    [Serializable]
    public class AssociativeDimensionAnchor
    {
        public Guid EdgeId { get; set; }
        public AssociativeAnchorMode Mode { get; set; }
        /// <summary>The position on the edge (0..1) for Parameter and CenterLine.</summary>
        public double Parameter { get; set; }

        public AssociativeDimensionAnchor Clone() => (AssociativeDimensionAnchor)MemberwiseClone();
    }
}
