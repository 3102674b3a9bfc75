/*
 * Settings and result types for simplifying a 2D outline: line cleanup with a tolerance is on by
 * default, small-hole and small-detail removal are off, and FeatureSize defaults to 1. The result
 * holds curves before and after, replacement objects, a planar region and removal counts.
 */
using System.Numerics;
using ACadSharp;
using ACadSharp.Entities;
using RalveLin.Curve2D;
using RalveLin.GeoObject;

namespace RalveLin.Analysis;

public sealed class AnalysisSimplify2DSettings
{
    public bool CleanLines { get; set; } = true;
    public double Tolerance { get; set; } = .01;
    public bool RemoveSmallHoles { get; set; }
    public bool RemoveSmallDetails { get; set; }
    public double FeatureSize { get; set; } = 1;
}

public sealed class AnalysisSimplify2DResult
{
    public IGeoObject[] Replacements { get; internal set; }
    public ICurve2D[] Before { get; internal set; }
    public ICurve2D[] After { get; internal set; }
    public Face PlanarRegion { get; internal set; }
    public int RemovedDuplicates { get; internal set; }
    public int RemovedVertices { get; internal set; }
    public int RemovedHoles { get; internal set; }
    public int RemovedDetails { get; internal set; }
    public bool Changed => RemovedDuplicates + RemovedVertices + RemovedHoles + RemovedDetails > 0;
    /// <summary>
    /// Reads Before.Length and After.Length, so both must be assigned before Summary is used.
    /// </summary>
    public string Summary => $"輪郭の線・円弧：{Before.Length} → {After.Length}\n重複線の整理：{RemovedDuplicates}\u3000頂点の整理：{RemovedVertices}\n小穴の省略：{RemovedHoles}\u3000切欠き・丸み・面取りの省略：{RemovedDetails}";
}
