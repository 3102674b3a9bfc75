using System;
using System.Collections.Generic;
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    /// <summary>
    /// A surface through two families of curves (a network of sections).
    /// </summary>
    public static class NetworkSurfaceOperation
    {
        public static bool TryCreate(IList<ICurve> firstDirection, IList<ICurve> secondDirection, Project project, out Shell shell, out string error)
        {
            throw new NotImplementedException();
        }
    }
}
