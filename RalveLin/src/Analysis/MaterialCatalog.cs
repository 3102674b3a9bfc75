using System;
using System.Collections.Generic;
using System.Threading;
namespace RalveLin.Analysis;

/// <summary>
/// A list of analysis materials (the presets, or the user's stored catalog).
/// </summary>
public sealed class MaterialCatalog
{
    public List<AnalysisMaterial> Materials { get; set; } = new();
}
