/*
 * Defines the JSON-RPC method-name constants and the data shapes the protocol carries: requests to
 * create lines and circles or step through undo/redo history, an edit result, license records, and
 * an exception that pairs an error code with an optional license restriction. The records are
 * positional, so their values are set through constructors.
 */
using System.Text.Json;

namespace CyneVia.Api;

public static class JsonRpcMethods
{
    public const string Initialize = "initialize";
    public const string Create = "geometry.create";
    public const string Undo = "edit.undo";
    public const string Redo = "edit.redo";
    public const string GetLicense = "license.get";
    public const string SetLicense = "license.set";
    public const string OpenLicenseDialog = "license.open_dialog";
    public const string LicenseChanged = "license.changed";
    public const string Shutdown = "shutdown";
}

public sealed record LineDefinition(Point3 Start, Point3 End);

public sealed record CircleDefinition(Point3 Center, double Radius, Point3 Normal);

/// <summary>
/// SelectCreated is optional and defaults to true when a caller omits it.
/// </summary>
public sealed record CreateGeometryRequest(
    string DocumentId,
    long ExpectedRevision,
    string OperationId,
    LineDefinition[] Lines,
    CircleDefinition[] Circles,
    bool SelectCreated = true);

public sealed record HistoryRequest(
    string DocumentId,
    long ExpectedRevision,
    string OperationId);

public sealed record EditResult(
    DocumentInfo Document,
    EntityInfo[] Entities,
    bool Changed);

public sealed class CadApiException : Exception
{
    /// <summary>
    /// Code is stored apart from the message text; LicenseRestriction stays null unless set with an
    /// object initializer.
    /// </summary>
    public CadApiException(string code, string message)
        : base(message)
    {
        Code = code;
    }

    public string Code { get; }
    public LicenseRestriction? LicenseRestriction { get; init; }
}

public sealed record LicenseRestriction(
    string Feature,
    string Operation,
    string CurrentPlan,
    string[] RequiredPlans,
    bool Retryable = false);

/// <summary>
/// Only CurrentPlan and CustomAddinsAllowed are required; the other two parameters fall back to
/// their defaults.
/// </summary>
public sealed record LicenseCapabilities(
    string CurrentPlan,
    bool CustomAddinsAllowed,
    bool McpAvailable = true,
    string FreeAddinPolicy = "bundled_sample_only");
