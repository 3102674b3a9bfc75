/*
 * Loft input of profile ids; by default the result is solid, there is no guide (null) and the
 * sources are kept.
 */
using System.Text.Json.Serialization;
namespace CyneVia.Api;
public sealed record LoftParameters(string[] ProfileIds, bool Solid = true, string? GuideId = null, bool DeleteSources = false);
