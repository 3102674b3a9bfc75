using RalveLin.Attribute;

namespace RalveLin.GeoObject
{
    public partial interface IGeoObject
    {
        /// <summary>The animation drive that moves this object (null if none).</summary>
        IDrive Drive { get; set; }
        /// <summary>True if this object or one of its children refers to <paramref name="attribute"/>.</summary>
        bool IsAttributeUsed(INamedAttribute attribute);
    }
}
