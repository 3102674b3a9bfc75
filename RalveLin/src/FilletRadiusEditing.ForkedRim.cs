using System;
using System.Linq;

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
            // the rim forks where three or more of the sharp edges meet at one vertex
            attempted = edges.SelectMany(e => new[] { e.Vertex1, e.Vertex2 }).GroupBy(v => v).Any(g => g.Count() >= 3);
            if (!attempted) return null;
            // all chains of the fork are rounded in one call, so that the corner where they meet is built once
            GeoObject.Shell result = GeoObject.Make3D.MakeFillet(edges, radius, out GeoObject.Shell filletFaces);
            return filletFaces == null ? null : result;
        }
    }
}
