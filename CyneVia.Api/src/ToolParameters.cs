/*
 * Immutable records that carry the arguments for layer edits and for rotating, scaling, mirroring
 * or arraying entities named by string IDs.
 */
namespace CyneVia.Api;

/// <summary>
/// Only Name is required; every other member defaults to null, except MakeCurrent, which defaults
/// to false.
/// </summary>
public sealed record SetLayerParameters(string Name, CadColor? Color = null, bool? Locked = null, int? Transparency = null, bool MakeCurrent = false, string? LinePattern = null, string? LineWidth = null);
public sealed record DeleteLayerParameters(string Name);
public sealed record RotateParameters(string[] EntityIds, Point3 Center, Point3 Axis, double AngleDegrees, bool Copy = false);
public sealed record ScaleParameters(string[] EntityIds, Point3 Center, double Factor, bool Copy = false);
public sealed record MirrorParameters(string[] EntityIds, Point3 PlaneOrigin, Point3 PlaneNormal, bool Copy = false);
public sealed record LinearArrayParameters(string[] EntityIds, Point3 Step, int Count, bool IncludeOriginalCopy = false);
