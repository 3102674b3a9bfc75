/*
 * Immutable positional records carry defaulted parameter sets for running a mesh analysis,
 * defining an animation view and defining an animation drive, with value equality.
 */
namespace CyneVia.Api;

/// <summary>
/// The default time settings agree: EndTime 60 stepped by TimeStep 1 gives the points 0, 1, up to
/// 60, which is 61, the default OutputCount.
/// </summary>
public sealed record AnalysisSolveParameters(
    AnalysisMeshData Mesh,
    AnalysisMaterialData Material,
    AnalysisConditionData[] Conditions,
    string Kind = "elastic",
    double Thickness = 1.0,
    bool PlaneStrain = false,
    bool TransientThermal = false,
    double InitialTemperature = 20.0,
    double EndTime = 60.0,
    double TimeStep = 1.0,
    int OutputCount = 61);

public sealed record AnimationViewParameters(
    string Name,
    Point3 Direction,
    Point3 Up,
    string RepeatMode = "once",
    int RepeatCount = 1,
    double Speed = 1.0,
    string[]? VisibleLayers = null,
    string Mode = "upsert");

/// <summary>
/// Optional axis, curve, drive and dependency values default to null, so callers may leave them
/// out.
/// </summary>
public sealed record AnimationDriveParameters(
    string Name,
    string Kind,
    string[] EntityIds,
    Point3? AxisOrigin = null,
    Point3? AxisDirection = null,
    string? CurveId = null,
    string? FirstDrive = null,
    string? SecondDrive = null,
    string? DependsOn = null,
    double Position = 0.0,
    double NullPosition = 0.0,
    bool Tangential = true,
    bool Stretch = false,
    string Mode = "upsert");
