/*
 * Holds the results of a contour closure check and of a gap repair; library code fills the counts
 * and collections through internal setters, and callers only read them.
 */
using System.Collections.Generic;
using RalveLin.GeoObject;

namespace RalveLin;

public sealed class ClosedContourCheckResult
{
    private readonly List<GeoPoint> problemPoints = new();
    internal readonly List<ICurve> overlapCurves = new();

    public int SelectedObjectCount { get; internal set; }
    public int CurveObjectCount { get; internal set; }
    public int PrimitiveCurveCount { get; internal set; }
    public int ContourCount { get; internal set; }
    public int ClosedContourCount { get; internal set; }
    public int OpenContourCount { get; internal set; }
    public int DanglingEndpointCount { get; internal set; }
    public int BranchPointCount { get; internal set; }
    public int DuplicatePairCount { get; internal set; }
    public int PartialOverlapPairCount { get; internal set; }
    /// <summary>
    /// Duplicate and partial overlap pairs both count as overlaps.
    /// </summary>
    public int OverlapPairCount => DuplicatePairCount + PartialOverlapPairCount;
    public IReadOnlyList<ICurve> OverlapCurves => overlapCurves;
    public int UnsupportedObjectCount { get; internal set; }
    public int DegenerateCurveCount { get; internal set; }
    public double Tolerance { get; internal set; }
    public bool IsCoplanar { get; internal set; }
    public bool HasCommonPlane { get; internal set; }
    public Plane CommonPlane { get; internal set; }
    public IReadOnlyList<GeoPoint> ProblemPoints => problemPoints;
    /// <summary>
    /// Dangling endpoints and branch points are not tested here; only open contours, degenerate
    /// curves, overlaps and coplanarity decide closure.
    /// </summary>
    public bool IsAllClosed => CurveObjectCount > 0 && PrimitiveCurveCount > 0 && IsCoplanar &&
        OpenContourCount == 0 && DegenerateCurveCount == 0 && OverlapPairCount == 0;

    internal void AddProblemPoint(GeoPoint point) => problemPoints.Add(point);
}

public sealed class ContourGapRepairResult
{
    public GeoObjectList ConsumedObjects { get; internal set; } = new();
    public GeoObjectList ReplacementObjects { get; internal set; } = new();
    public GeoObjectList ResultSelection { get; internal set; } = new();
    public int ConnectedGapCount { get; internal set; }
    /// <summary>
    /// Reports a change only when gaps were connected and replacement objects exist.
    /// </summary>
    public bool HasChanges => ConnectedGapCount > 0 && ReplacementObjects.Count > 0;
}
