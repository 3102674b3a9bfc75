/*
 * Builds operation requests for a document. The extension copies the document's id and revision
 * and attaches the parameters serialized with LocalProtocol.Json options. The records define
 * parameter shapes for geometry updates and curve trims.
 */
using System.Text.Json;

namespace CyneVia.Api;

public sealed record GeometryUpdate(string EntityId, GeometryDefinition Geometry);

public sealed record UpdateGeometryParameters(GeometryUpdate[] Updates);

public sealed record TrimCurveParameters(string EntityId, double StartParameter, double EndParameter);

public static class AutomationExtensions
{
    public static OperationRequest Operation<T>(
        this DocumentInfo document,
        string operation,
        T parameters,
        bool selectResult = true,
        string? operationId = null)
    {
        return new OperationRequest(
            document.Id,
            document.Revision,
            operationId ?? Guid.NewGuid().ToString("D"),
            operation,
            JsonSerializer.SerializeToElement(parameters, LocalProtocol.Json),
            selectResult);
    }
}
