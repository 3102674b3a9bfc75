/*
 * Immutable result carriers for the calculation helpers: a closest-point pair with its distance,
 * 2D section properties (area, centroid, two inertia values), and a solid volume with its
 * centroid. Each is a readonly struct whose values are set once by its constructor.
 */
using System.Collections.Concurrent;
using RalveLin.GeoObject;
using MathNet.Numerics;

namespace RalveLin.Actions;

internal readonly struct ClosestPointResult
{
    internal ClosestPointResult(double distance, GeoPoint firstPoint, GeoPoint secondPoint)
    {
        Distance = distance;
        FirstPoint = firstPoint;
        SecondPoint = secondPoint;
    }

    internal double Distance { get; }
    internal GeoPoint FirstPoint { get; }
    internal GeoPoint SecondPoint { get; }
}

internal readonly struct SectionProperties2D
{
    internal SectionProperties2D(double area, GeoPoint2D centroid, double inertiaX, double inertiaY)
    {
        Area = area;
        Centroid = centroid;
        InertiaX = inertiaX;
        InertiaY = inertiaY;
    }

    internal double Area { get; }
    internal GeoPoint2D Centroid { get; }
    internal double InertiaX { get; }
    internal double InertiaY { get; }
}

/// <summary>
/// TryGetSolidMassProperties returns this to the solid measuring action, which shows Volume and
/// places its marker at Centroid.
/// </summary>
internal readonly struct SolidMassProperties
{
    internal SolidMassProperties(double volume, GeoPoint centroid)
    {
        Volume = volume;
        Centroid = centroid;
    }

    internal double Volume { get; }
    internal GeoPoint Centroid { get; }
}
