using System;
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    /// <summary>
    /// The cosmetic thread lines that holes with a thread carry.
    /// </summary>
    public static class CosmeticThreads
    {
        /// <summary>True if the object is a thread line shown in drawings.</summary>
        public static bool IsDrawing(IGeoObject geoObject)
        {
            throw new NotImplementedException();
        }

        /// <summary>True if the thread line is hidden (drawn with the hidden line style).</summary>
        public static bool IsHidden(IGeoObject geoObject)
        {
            throw new NotImplementedException();
        }
    }
}
