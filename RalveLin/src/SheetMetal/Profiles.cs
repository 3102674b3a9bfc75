/*
 * Adds hems and jogs to sheet-metal solids, using SheetMetalProfileStep to describe one bend by
 * its angle, straight length and radius. Hem checks the gap and calls AddFlanges with a 180° bend
 * whose radius is half the gap. Jog computes the slanted leg and passes two opposite steps to
 * Create.
 */
namespace RalveLin.SheetMetal
{
    using GeoObject;
    using System;
    using System.Collections.Generic;

    public sealed class SheetMetalProfileStep
    {
        public double Angle { get; set; } = 90;
        public double Length { get; set; } = 20;
        public double Radius { get; set; } = 1;
    }

    public static partial class SheetMetalProfiles
    {
        public static Solid Hem(Solid source, IEnumerable<Edge> edges, SheetMetalRules rules, double length, double gap)
        {
            if (!double.IsFinite(gap) || gap <= 1e-6)
                throw SheetMetalOperations.Error("PositiveBendOnly");
            var r = rules.Clone();
            // A 180° bend with radius gap/2 puts its two legs the gap apart, so a gap of 2 gives a
            // radius of 1.
            r.Radius = gap / 2;
            return SheetMetalBending.AddFlanges(source, edges, r, length, 180, 0, false, .1, 0, 0);
        }

		public static Solid Jog(Solid source, Edge edge, SheetMetalRules rules, double height, double length, double angle = 90)
        {
			double theta = angle * Math.PI / 180;
			if (!double.IsFinite(height) || !double.IsFinite(angle) || angle <= 0 || angle >= 180)
                throw SheetMetalOperations.Error("PositiveBendOnly");
            // Subtracts from the height the rise taken up by the two bends, (2R+T)(1−cosθ), and
            // divides by sinθ to get the slanted straight length. At 90° with height 10, R 1 and T
            // 2, this gives (10−4)/1 = 6.
            var area = (height - (2 * rules.Radius + rules.Thickness) * (1 - Math.Cos(theta))) / Math.Sin(theta);
            if (area <= 1e-6)
                throw SheetMetalForming.Error("段差高さが不足しています。高さを増やすか内Rを小さくしてください。");
            // The second step bends by -angle, which restores the original direction and leaves a
            // parallel offset.
            return Create(source, edge, rules, new[] {
				new SheetMetalProfileStep { Angle = angle, Length = area, Radius = rules.Radius },
				new SheetMetalProfileStep { Angle = -angle, Length = length, Radius = rules.Radius } });
        }
    }
}
