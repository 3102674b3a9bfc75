using System;
using System.Collections.Generic;
using System.Threading;
namespace RalveLin.Analysis;

/// <summary>
/// A rectangle of a 2D model in which the mesh is made finer (element size <see cref="Size"/>).
/// </summary>
public sealed class AnalysisRefinement2D
{
    public double MinX { get; set; }
    public double MinY { get; set; }
    public double MaxX { get; set; }
    public double MaxY { get; set; }
    public double Size { get; set; }

    public void Validate()
    {
        if (!double.IsFinite(MinX) || !double.IsFinite(MinY) || !double.IsFinite(MaxX) || !double.IsFinite(MaxY) || MaxX <= MinX || MaxY <= MinY)
            throw new ArgumentException("細分化範囲を確認してください。");
        if (!double.IsFinite(Size) || Size <= 0)
            throw new ArgumentException("細分化のメッシュ寸法は正の数にしてください。");
    }
}
