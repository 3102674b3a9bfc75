/*
 * Immutable records carrying arguments for block operations: grouping entities into a named block
 * around a base point, inserting a block by name, and setting attribute or dynamic values on an
 * entity.
 */
namespace CyneVia.Api;
using System.Text.Json;

public sealed record BlockCreateParameters(string[] EntityIds, string Name, Point3 BasePoint);

/// <summary>
/// Only Name and Position are required; scale and normal may be omitted, and rotation defaults to
/// zero.
/// </summary>
public sealed record BlockInsertParameters(
    string Name,
    Point3 Position,
    Point3? Scale = null,
    double RotationDegrees = 0,
    Point3? Normal = null);

public sealed record BlockValue(string Name, string Value);

public sealed record BlockAttributesParameters(string EntityId, BlockValue[] Values);

public sealed record BlockDynamicParameters(string EntityId, string Key, string Value);
