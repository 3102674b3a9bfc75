/*
 * Immutable records carry assembly mesh and solve inputs, document and operation requests tagged
 * with an expected revision, and operation descriptions with availability details.
 */
using System.Text.Json;

namespace CyneVia.Api;

public sealed record AssemblyMeshData(AnalysisMeshData Mesh, int[] ElementBodies, string[] BodyNames, AnalysisContactData[] Contacts, AnalysisBoundaryData[] BodySurfaces);
/// <summary>
/// Defaults describe an elastic, non-transient solve; the time settings start at 20 degrees and run
/// to 60 in steps of 1.
/// </summary>
public sealed record AssemblySolveParameters(
    AssemblyMeshData Mesh,
    AnalysisMaterialData[] BodyMaterials,
    AnalysisConditionData[] Conditions,
    string Kind = "elastic",
    bool TransientThermal = false,
    double InitialTemperature = 20,
    double EndTime = 60,
    double TimeStep = 1,
    int OutputCount = 61);

public sealed record DocumentRequest(string DocumentId, long ExpectedRevision);
/// <summary>
/// Parameters stays a raw JSON element, so its shape depends on the named operation.
/// </summary>
public sealed record OperationRequest(string DocumentId, long ExpectedRevision, string OperationId, string Operation, JsonElement Parameters, bool SelectResult = true);

/// <summary>
/// UnavailableReason is null unless given.
/// </summary>
public sealed record OperationInfo(string Name, string Description, string ParameterType, string Execution, bool Available, string? UnavailableReason = null)
{
    public string? UnavailableCode { get; init; }
    public LicenseRestriction? LicenseRestriction { get; init; }
}
