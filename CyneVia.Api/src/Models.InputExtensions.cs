/*
 * Provides extension methods that drive interactive CAD input through ICadInputApi, plus the
 * records they exchange. Each Get*Async helper uses Request to build a CadInputRequest stamped
 * with the document's id and revision, a fresh operation id and a kind string. It then passes the
 * request to PromptAsync, which starts the input and polls it until its state leaves "waiting".
 * DragAsync follows the same start-and-poll path, but whenever the reported cursor point changes
 * it also sends a preview built by the caller. Both methods cancel the pending operation by its
 * operation id before rethrowing an exception.
 */
using System.Text.Json;
using System.Text.Json.Serialization;

namespace CyneVia.Api;

public sealed record SelectionRegionRequest(
    string DocumentId,
    long ExpectedRevision,
    string Mode,
    Point3? First = null,
    Point3? Second = null,
    SelectionFilter? Filter = null,
    bool SetSelection = true
);

/// <summary>
/// Carries preview geometry for a running input. DragAsync overwrites InputId with the live input's
/// id, so a preview callback can leave it at any value.
/// </summary>
public sealed record InputPreviewRequest(
    string InputId,
    LineDefinition[]? Lines,
    CircleDefinition[]? Circles
);

public static class CadInputExtensions
{
    /// <summary>
    /// Arguments and the token are checked before any remote call is made. The method then starts
    /// the input and re-reads it every 50 ms while State is "waiting", and returns the first result
    /// in any other state.
    /// </summary>
    public static async Task<CadInputResult> PromptAsync(
        this ICadInputApi api,
        CadInputRequest request,
        CancellationToken cancellationToken = default
    )
    {
        ArgumentNullException.ThrowIfNull(api);
        ArgumentNullException.ThrowIfNull(request);
        cancellationToken.ThrowIfCancellationRequested();
        try
        {
            var result = await api.StartInputAsync(request, cancellationToken);
            while (result.State == "waiting")
            {
                await Task.Delay(50, cancellationToken);
                result = await api.GetInputAsync(result.InputId, cancellationToken);
            }

            return result;
        }
        catch (OperationCanceledException) when (cancellationToken.IsCancellationRequested)
        {
            // This handler runs only when the caller's own token caused the cancellation.
            // Cancelling uses CancellationToken.None because the caller's token is already
            // cancelled and would abort the cleanup call itself.
            try
            {
                await api.CancelInputAsync(request.OperationId, CancellationToken.None);
            }
            catch (CadApiException)
            {
            }

            // A CadApiException from the cleanup call is discarded, so the caller still receives
            // the original OperationCanceledException.
            throw;
        }
    }

    /// <summary>
    /// Every request gets a new GUID in "D" format as its operation id, which is the id PromptAsync
    /// and DragAsync pass to CancelInputAsync.
    /// </summary>
    private static CadInputRequest Request(
        DocumentInfo d,
        string kind,
        string prompt,
        PointInputOptions? p = null,
        SelectionInputOptions? s = null,
        ValueInputOptions? v = null
    ) =>
        new(d.Id, d.Revision, Guid.NewGuid().ToString("D"), kind, prompt, p, s, v, false);

    /// <summary>
    /// Rubber-band feedback is on by default, and the base point is optional.
    /// </summary>
    public static Task<CadInputResult> GetPointAsync(
        this ICadInputApi api,
        DocumentInfo document,
        string prompt,
        Point3? basePoint = null,
        bool rubberBand = true,
        CancellationToken cancellationToken = default
    ) =>
        PromptAsync(
            api,
            Request(document, "point", prompt, new PointInputOptions(basePoint, rubberBand)),
            cancellationToken
        );

    public static Task<CadInputResult> GetCornerAsync(
        this ICadInputApi api,
        DocumentInfo document,
        string prompt,
        Point3 basePoint,
        CancellationToken cancellationToken = default
    ) =>
        PromptAsync(
            api,
            Request(document, "corner", prompt, new PointInputOptions(basePoint, true)),
            cancellationToken
        );

    /// <summary>
    /// Distance and angle prompts both need a base point, always have rubber band on, and may take
    /// value options.
    /// </summary>
    public static Task<CadInputResult> GetDistanceAsync(
        this ICadInputApi api,
        DocumentInfo document,
        string prompt,
        Point3 basePoint,
        ValueInputOptions? options = null,
        CancellationToken cancellationToken = default
    ) =>
        PromptAsync(
            api,
            Request(document, "distance", prompt, new PointInputOptions(basePoint, true), null, options),
            cancellationToken
        );

    public static Task<CadInputResult> GetAngleAsync(
        this ICadInputApi api,
        DocumentInfo document,
        string prompt,
        Point3 basePoint,
        ValueInputOptions? options = null,
        CancellationToken cancellationToken = default
    ) =>
        PromptAsync(
            api,
            Request(document, "angle", prompt, new PointInputOptions(basePoint, true), null, options),
            cancellationToken
        );

    public static Task<CadInputResult> GetIntegerAsync(
        this ICadInputApi api,
        DocumentInfo document,
        string prompt,
        ValueInputOptions? options = null,
        CancellationToken cancellationToken = default
    ) =>
        PromptAsync(api, Request(document, "integer", prompt, null, null, options), cancellationToken);

    public static Task<CadInputResult> GetDoubleAsync(
        this ICadInputApi api,
        DocumentInfo document,
        string prompt,
        ValueInputOptions? options = null,
        CancellationToken cancellationToken = default
    ) =>
        PromptAsync(api, Request(document, "double", prompt, null, null, options), cancellationToken);

    public static Task<CadInputResult> GetStringAsync(
        this ICadInputApi api,
        DocumentInfo document,
        string prompt,
        ValueInputOptions? options = null,
        CancellationToken cancellationToken = default
    ) =>
        PromptAsync(api, Request(document, "string", prompt, null, null, options), cancellationToken);

    /// <summary>
    /// The keywords are placed in ValueInputOptions with defaultKeyword as its first argument and a
    /// final flag of true. The remaining fields are null.
    /// </summary>
    public static Task<CadInputResult> GetKeywordsAsync(
        this ICadInputApi api,
        DocumentInfo document,
        string prompt,
        string[] keywords,
        string? defaultKeyword = null,
        CancellationToken cancellationToken = default
    ) =>
        PromptAsync(
            api,
            Request(
                document,
                "keyword",
                prompt,
                null,
                null,
                new ValueInputOptions(defaultKeyword, null, null, null, keywords, true)
            ),
            cancellationToken
        );

    /// <summary>
    /// The selection is limited to exactly one item (minimum 1, maximum 1) of kind "entity", with
    /// the caller's filter.
    /// </summary>
    public static Task<CadInputResult> GetEntityAsync(
        this ICadInputApi api,
        DocumentInfo document,
        string prompt,
        SelectionFilter? filter = null,
        CancellationToken cancellationToken = default
    ) =>
        PromptAsync(
            api,
            Request(
                document,
                "entity",
                prompt,
                null,
                new SelectionInputOptions(filter, false, 1, 1, "entity")
            ),
            cancellationToken
        );

    /// <summary>
    /// The caller's selection options are passed through unchanged, and null is allowed.
    /// </summary>
    public static Task<CadInputResult> GetSelectionAsync(
        this ICadInputApi api,
        DocumentInfo document,
        string prompt,
        SelectionInputOptions? options = null,
        CancellationToken cancellationToken = default
    ) => PromptAsync(api, Request(document, "selection", prompt, null, options), cancellationToken);

    /// <summary>
    /// Uses the same "entity" request kind as GetEntityAsync but puts the caller's kind in the
    /// selection options and applies no filter.
    /// </summary>
    public static Task<CadInputResult> GetSubentityAsync(
        this ICadInputApi api,
        DocumentInfo document,
        string prompt,
        string kind,
        CancellationToken cancellationToken = default
    ) =>
        PromptAsync(
            api,
            Request(document, "entity", prompt, null, new SelectionInputOptions(null, false, 1, 1, kind)),
            cancellationToken
        );

    /// <summary>
    /// Only point, corner, distance and angle kinds are accepted, because previews are produced
    /// from the reported cursor point.
    /// </summary>
    public static async Task<CadInputResult> DragAsync(
        this ICadInputApi api,
        CadInputRequest request,
        Func<Point3, InputPreviewRequest> preview,
        CancellationToken cancellationToken = default
    )
    {
        ArgumentNullException.ThrowIfNull(preview);
        if (request.Kind is not ("point" or "corner" or "distance" or "angle"))
            throw new ArgumentException("Drag requires point-based input.");
        try
        {
            // This check sits inside the try, so an already-cancelled token still reaches the
            // catch and CancelInputAsync.
            cancellationToken.ThrowIfCancellationRequested();
            var result = await api.StartInputAsync(request, cancellationToken);
            Point3? last = null;
            while (result.State == "waiting")
            {
                var p = result.CursorPoint;
                // A preview is sent only when the cursor has moved. If two polls report the same
                // point, only one preview is sent.
                if (p is not null && p != last)
                {
                    var next = preview(p) with { InputId = result.InputId };
                    // The update's result replaces the polled result, so a completion reported by
                    // the update leaves the loop without another poll.
                    result = await api.UpdateInputPreviewAsync(next, cancellationToken);
                    last = p;
                    if (result.State != "waiting")
                        break;
                }

                // Polls every 30 ms, faster than PromptAsync's 50 ms, so previews follow the
                // cursor more closely.
                await Task.Delay(30, cancellationToken);
                result = await api.GetInputAsync(result.InputId, cancellationToken);
            }

            return result;
        }
        catch
        {
            // Any exception, including one thrown by the preview callback, cancels the operation
            // before it is rethrown.
            try
            {
                await api.CancelInputAsync(request.OperationId, CancellationToken.None);
            }
            catch (CadApiException)
            {
            }

            throw;
        }
    }
}

public sealed record InteractiveCommandInfo(
    string Id,
    string Group,
    bool Available,
    string? UnavailableReason = null
)
{
    /// <summary>
    /// These init-only properties sit outside the positional parameters, so they are set with an
    /// object initializer.
    /// </summary>
    public string? UnavailableCode { get; init; }

    public LicenseRestriction? LicenseRestriction { get; init; }
}

public sealed record InteractiveCommandRequest(
    string DocumentId,
    long ExpectedRevision,
    string OperationId,
    string CommandId
);

public sealed record InteractiveCommandResult(
    string CommandId,
    string State,
    string Message
);
