namespace CyneVia.Api;

/// <summary>Parameters for assembly contact rebuild.</summary>
public sealed record AssemblyContactsParameters(string[] EntityIds, double Tolerance = 0.01);

/// <summary>Parameters for assembly surface meshing.</summary>
public sealed record AssemblyMeshParameters(
    string[] EntityIds,
    double MeshSize = 5.0,
    double Tolerance = 0.01,
    int[]? ExcludedContactGroups = null);

/// <summary>An assembly contact record between two bodies.</summary>
public sealed record AnalysisContactData(
    int Group,
    int Body1,
    int Body2,
    double Area,
    bool Enabled = true,
    double[][]? Outline = null);
