using System;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// The symbols a point is painted with; they can be combined (Plus | Circle).
    /// </summary>
    [Flags]
    public enum PointSymbol
    {
        Empty = 0,
        Dot = 1,
        Plus = 2,
        Cross = 4,
        Line = 8,
        Square = 16,
        Circle = 32,
        Select = 64
    }
}
