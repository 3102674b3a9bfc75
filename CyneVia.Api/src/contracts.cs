/*
 * Immutable records describe which file formats can be saved or exported and why one may be
 * unavailable, the state and result of a save or export operation for a document revision, its
 * error and extra output files, and a fill appearance for geometry.
 */
using System.Text.Json;
using System.Text.Json.Serialization;

namespace CyneVia.Api;

public sealed record FileFormatInfo(
    string Format,
    string[] Extensions,
    bool CanSave,
    bool CanExport,
    bool Available,
    string Description,
    string? UnavailableCode = null,
    LicenseRestriction? LicenseRestriction = null);

public sealed record FileOutputError(
    string Code,
    string Message,
    bool Retryable = false,
    LicenseRestriction? LicenseRestriction = null);

public sealed record FileOutputArtifact(
    string FilePath,
    long Bytes,
    string Sha256);

public sealed record FileOperationInfo(
    string OperationId,
    string DocumentId,
    long SourceRevision,
    string Kind,
    string FilePath,
    string Format,
    string State,
    bool DocumentSaved = false,
    long? Bytes = default,
    string? Sha256 = default,
    string[]? Warnings = default,
    FileOutputError? Error = default)
{
    /// <summary>
    /// Defaults to an empty array rather than null, so callers can enumerate it even when no extra
    /// files were written.
    /// </summary>
    public FileOutputArtifact[] AdditionalFiles { get; init; } = [];
}

/// <summary>Fill appearance for geometry.</summary>
public sealed record FillAppearance(
    CadColor Color,
    string Pattern = "none",
    CadColor? Color2 = null,
    double AngleDegrees = 0,
    int Transparency = 0);
