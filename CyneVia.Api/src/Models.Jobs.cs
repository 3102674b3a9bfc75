/*
 * Declares immutable records for job work: interference and primitive parameters, a start request
 * with a timeout in seconds, job status, and a commit request tied to an expected revision.
 */
namespace CyneVia.Api;

public sealed record InterferenceParameters(string[] EntityIds, double Tolerance = 0.000001, InterferencePair[]? Pairs = null);
public sealed record InterferencePair(string FirstEntityId, string SecondEntityId);
public sealed record StartOperationRequest(OperationRequest Request, int TimeoutSeconds = 120);
/// <summary>
/// ResultCount defaults to 0 and ErrorCode and Message to null, so a status can be built from its
/// required fields alone.
/// </summary>
public sealed record JobInfo(string Id, string DocumentId, long SourceRevision, string Operation, string State, string Stage, int ResultCount = 0, string? ErrorCode = null, string? Message = null);
public sealed record CommitJobRequest(string DocumentId, long ExpectedRevision, string OperationId, string JobId);
public sealed record PrimitiveParameters(string Kind, Point3 Origin, Point3? Size = null, Point3? Axis = null, double Radius = 10, double SecondRadius = 5);
