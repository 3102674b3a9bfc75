using System;
using System.Collections.Generic;
using System.Threading;
using RalveLin.GeoObject;

namespace RalveLin.Analysis;

/// <summary>
/// Several solids prepared for one mesh: their names and the contact faces between them.
/// </summary>
public sealed class AnalysisAssembly
{
    public string[] BodyNames { get; set; } = [];
    public AnalysisContact[] Contacts { get; set; } = [];

    /// <summary>Imprints the contacts of the solids on each other, writes the assembly geometry into
    /// <paramref name="folder"/> and returns the bodies and contacts found.</summary>
    public static AnalysisAssembly PrepareGeometry(IGeoObject[] solids, string folder)
    {
        throw new NotImplementedException();
    }

    /// <summary>Joins the meshes of the bodies at the contacts, except the excluded contact groups.</summary>
    public AnalysisMesh Connect(AnalysisMesh mesh, int[] excludedContactGroups)
    {
        throw new NotImplementedException();
    }
}
