using System;
using System.Drawing;
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    /// <summary>
    /// Finds the curve under the mouse that a block with an alignment parameter aligns to.
    /// </summary>
    public static class DynamicAlignmentPicking
    {
        public static bool TryPick(IView view, System.Drawing.Point mousePoint, BlockRef reference, Plane plane, out GeoPoint point, out GeoVector tangent)
        {
            throw new NotImplementedException();
        }
    }
}
