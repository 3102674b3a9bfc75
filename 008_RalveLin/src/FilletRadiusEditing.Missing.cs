using System;

namespace RalveLin
{
    internal static partial class FilletRadiusEditing
    {
        /// <summary>
        /// Rebuilds a fillet rim that forks (several fillet chains meeting at one rim) with the new radius.
        /// <paramref name="attempted"/> tells whether the edges form such a rim; the result is null if the
        /// rebuild failed.
        /// </summary>
        static GeoObject.Shell RebuildForkedRim(GeoObject.Shell sharp, Edge[] edges, double radius, out bool attempted)
        {
            throw new NotImplementedException();
        }
    }
}
