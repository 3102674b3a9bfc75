/*
 * FilletParameters picks edges and ResizeFilletParameters picks faces, each on one entity with one
 * radius.
 */
using System.Text.Json.Serialization;
namespace CyneVia.Api;
public sealed record FilletParameters(string EntityId, SubobjectRef[] Edges, double Radius);
public sealed record ResizeFilletParameters(string EntityId, SubobjectRef[] Faces, double Radius);
