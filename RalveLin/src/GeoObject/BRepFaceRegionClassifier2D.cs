/*
 * Holds a face's 2D boundary loops as edge, curve and reversal arrays, computing each loop's
 * signed area once at construction, and pairs one outline loop with its hole loops to form a
 * region.
 */
using System;
using System.Collections.Generic;
using RalveLin.Curve2D;

namespace RalveLin.GeoObject;

internal sealed class BRepWire2DLoop
{
    internal BRepWire2DLoop(Edge[] edges, ICurve2D[]? curves, bool[] reversed)
    {
        Edges = edges;
        Curves = curves;
        Reversed = reversed;
        SignedArea = CalculateSignedArea(curves);
    }

    internal Edge[] Edges { get; }

    internal ICurve2D[]? Curves { get; }

    internal bool[] Reversed { get; }

    internal double SignedArea { get; }

    internal double AbsoluteArea => Math.Abs(SignedArea);

    private static double CalculateSignedArea(ICurve2D[]? curves)
    {
        if (curves == null || curves.Length == 0)
        {
            return 0.0;
        }

        // Any exception from the area computation yields 0, as do null or empty curves, so a zero
        // area can mean a failed or missing computation.
        try
        {
            return Shapes.Border.SignedArea(curves);
        }
        catch
        {
            return 0.0;
        }
    }
}

internal sealed class BRepFaceRegion2D
{
    internal BRepFaceRegion2D(BRepWire2DLoop outline, IReadOnlyList<BRepWire2DLoop> holes)
    {
        Outline = outline;
        // A null hole list becomes empty, so callers can iterate Holes without checking for null.
        Holes = holes ?? Array.Empty<BRepWire2DLoop>();
    }

    internal BRepWire2DLoop Outline { get; }

    internal IReadOnlyList<BRepWire2DLoop> Holes { get; }
}
