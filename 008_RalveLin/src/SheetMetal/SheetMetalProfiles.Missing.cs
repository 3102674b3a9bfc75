using System;
using System.Collections.Generic;
using RalveLin.GeoObject;

namespace RalveLin.SheetMetal
{
    public static partial class SheetMetalProfiles
    {
        /// <summary>
        /// Adds a profile of consecutive flanges (one bend and one straight leg per step) at the edge.
        /// </summary>
        public static Solid Create(Solid source, Edge edge, SheetMetalRules rules, IEnumerable<SheetMetalProfileStep> steps)
        {
            throw new NotImplementedException();
        }
    }
}
