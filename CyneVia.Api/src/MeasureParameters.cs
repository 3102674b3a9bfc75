/*
 * Lists the entity ids to measure, with a tolerance that defaults to 0.001.
 */
namespace CyneVia.Api;

public sealed record MeasureParameters(string[] EntityIds, double Tolerance = 0.001);
