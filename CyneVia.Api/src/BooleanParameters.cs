/*
 * Immutable record of entity ids plus a kind string; its array compares by reference, not
 * contents.
 */
using System.Text.Json.Serialization;
namespace CyneVia.Api;

public sealed record BooleanParameters(string[] EntityIds, string Kind);
