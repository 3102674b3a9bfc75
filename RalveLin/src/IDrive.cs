using System.Collections.Generic;
using RalveLin.Actions;
using RalveLin.GeoObject;

namespace RalveLin
{
    /// <summary>
    /// A drive of an animation: moves its objects by one parameter (along an axis or a curve),
    /// possibly on top of the drive it depends on.
    /// </summary>
    public interface IDrive
    {
        string Name { get; set; }
        /// <summary>The objects this drive moves (a <see cref="ListWithEvents{T}"/>).</summary>
        IList<IGeoObject> MovedObjects { get; }
        /// <summary>The drive whose movement this one adds to (null if none).</summary>
        IDrive DependsOn { get; set; }
        /// <summary>The current parameter of the drive.</summary>
        double Position { get; set; }
    }
}
