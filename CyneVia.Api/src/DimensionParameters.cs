/*
 * Carries one dimension's kind, points, text placement and orientation vectors.
 */
namespace CyneVia.Api;

public sealed record DimensionParameters(string Kind, Point3[] Points, Point3 TextPosition, Point3 Normal, Point3 Direction, double Radius = 0, string? Style = null);
