/*
 * Holds the bending rules for a sheet-metal part and checks their ranges. The K-factor comes from
 * a bend table when one is set.
 */
namespace RalveLin.SheetMetal;

using System.Linq;
using System.Text.Json;
using System.Text.Json.Serialization;
using GeoObject;
public sealed class SheetMetalRules
{
    /// <summary>
    /// This is the highest valid ReliefType, so the valid values are 0, 1 and 2.
    /// </summary>
    public const int NoRelief = 2;
    public double Thickness { get; set; } = 1;
    public double Radius { get; set; } = 1;
    public double KFactor { get; set; } = .4;
    public double ReliefWidth { get; set; } = 1;
    public double ReliefDepth { get; set; } = 1;
    public int ReliefType { get; set; }
    public SheetMetalBendTable? BendTable { get; set; }
    /// <summary>
    /// Returns the table's value for this thickness, radius and angle when a table is set, and the
    /// fixed KFactor otherwise.
    /// </summary>
    public double EffectiveK(double thickness, double radius, double angle)
        => BendTable?.EffectiveK(thickness, radius, angle) ?? KFactor;
    public void Validate()
    {
        BendTable?.Validate();
        // Lengths must be finite and greater than 0, and KFactor must lie between 0 and 1.
        if (new[] { Thickness, Radius, ReliefWidth, ReliefDepth }.Any(v => !double.IsFinite(v) || v <= 0) || !double.IsFinite(KFactor) || KFactor < 0 || KFactor > 1 || ReliefType < 0 || ReliefType > NoRelief) throw SheetMetalOperations.Error("InvalidRules");
    }
    /// <summary>
    /// A JSON round trip gives an independent copy, including the bend table.
    /// </summary>
    public SheetMetalRules Clone() => JsonSerializer.Deserialize<SheetMetalRules>(JsonSerializer.Serialize(this))!;
}
