/*
 * Immutable records carry meshing requests, the resulting mesh with its boundary node groups,
 * material properties and analysis conditions; they hold no logic and rely on positional
 * construction with defaults.
 */
namespace CyneVia.Api;

public sealed record AnalysisMeshParameters(
    string[] EntityIds,
    int Dimension,
    double MeshSize = 5.0,
    double Tolerance = 0.01);

public sealed record AnalysisBoundaryData(int Group, int[] Nodes, int Body = 0);

/// <summary>
/// Record equality compares these array members by reference, so two meshes with identical contents
/// are not equal unless they share the same arrays.
/// </summary>
public sealed record AnalysisMeshData(
    int Dimension,
    double[][] Points,
    int[][] Elements,
    AnalysisBoundaryData[] Boundaries,
    AnalysisBoundaryData[]? EdgeBoundaries = null,
    int[]? VertexNodes = null);

public sealed record AnalysisMaterialData(
    string Name = "Steel",
    double YoungModulus = 200_000,
    double PoissonRatio = 0.3,
    double Density = 7850,
    double Conductivity = 50,
    double SpecificHeat = 460,
    double ExpansionMicro = 12);

/// <summary>
/// Omitted arguments leave Node at -1 and Groups, NodeIds and BoundaryIndices null.
/// </summary>
public sealed record AnalysisConditionData(
    string Kind,
    int Group = 0,
    int Node = -1,
    string Target = "boundary",
    int[]? Groups = null,
    int[]? NodeIds = null,
    int[]? BoundaryIndices = null,
    double X = 0,
    double Y = 0,
    double Z = 0);
