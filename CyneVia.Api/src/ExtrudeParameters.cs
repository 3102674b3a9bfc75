/*
 * Extrude input of entity ids and a Direction vector; by default the result is solid and the
 * sources are kept.
 */
using System.Text.Json.Serialization;
namespace CyneVia.Api;

public sealed record ExtrudeParameters(string[] EntityIds, Point3 Direction, bool Solid = true, bool DeleteSources = false);
