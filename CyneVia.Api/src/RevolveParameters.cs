/*
 * Revolve input of one entity, an origin point and an axis; the angle defaults to a full 360
 * degrees and the source is kept.
 */
using System.Text.Json.Serialization;
namespace CyneVia.Api;
public sealed record RevolveParameters(string EntityId, Point3 Origin, Point3 Axis, double AngleDegrees = 360.0, bool DeleteSource = false);
