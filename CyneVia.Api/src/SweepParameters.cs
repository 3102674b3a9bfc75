/*
 * Sweep input naming one profile id and one path id; the sources are kept unless DeleteSources is
 * set.
 */
using System.Text.Json.Serialization;
namespace CyneVia.Api;
public sealed record SweepParameters(string ProfileId, string PathId, bool DeleteSources = false);
