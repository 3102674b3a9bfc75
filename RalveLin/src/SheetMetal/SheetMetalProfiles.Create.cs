using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.GeoObject;

namespace RalveLin.SheetMetal
{
    public static partial class SheetMetalProfiles
    {
        /// <summary>
        /// Adds a profile of consecutive flanges (one bend and one straight leg per step) at the edge.
        /// </summary>
        public static Solid Create(Solid source, Edge edge, SheetMetalRules rules, IEnumerable<SheetMetalProfileStep> steps)
        {
            SheetMetalProfileStep[] list = steps?.ToArray();
            if (list == null || list.Length == 0 || !(edge?.Curve3D is Line)) throw SheetMetalOperations.Error("OneEdge");
            if (list.Any(s => !double.IsFinite(s.Angle) || s.Angle == 0 || Math.Abs(s.Angle) > 180)) throw SheetMetalOperations.Error("PositiveBendOnly");
            Solid result = source;
            Edge current = edge;
            for (int i = 0; i < list.Length; i++)
            {
                SheetMetalRules stepRules = rules.Clone();
                stepRules.Radius = list[i].Radius;
                // A flange bends toward the side of the sheet face that holds the picked edge.
                result = SheetMetalBending.AddFlange(result, current, stepRules, list[i].Length, Math.Abs(list[i].Angle));
                if (i + 1 == list.Length) break;
                // The next step starts at the free end of this leg: on its inner face (toward the bend
                // centre, z = 0 along N in the panel's flat frame) when it turns the same way, on the
                // outer face (z = -thickness) when its angle has the other sign.
                SheetMetalPart part = SheetMetalPart.Read(result) ?? throw SheetMetalOperations.Error("NotRecognized");
                int index = part.Bends.Count - 1;
                SheetMetalBend bend = part.Bends[index];
                ModOp place = SheetMetalBending.PanelTransform(part, index);
                double z = Math.Sign(list[i + 1].Angle) == Math.Sign(list[i].Angle) ? 0 : -bend.Thickness;
                GeoPoint a = place * (bend.Origin + (bend.Allowance + bend.Length) * bend.U + z * bend.N);
                GeoPoint b = a + place * bend.Axis;
                current = result.Shells[0].Edges.FirstOrDefault(e => e.Curve3D is Line &&
                    (((e.Curve3D.StartPoint | a) < 1e-6 && (e.Curve3D.EndPoint | b) < 1e-6) || ((e.Curve3D.StartPoint | b) < 1e-6 && (e.Curve3D.EndPoint | a) < 1e-6)))
                    ?? throw SheetMetalOperations.Error("OneEdge");
            }
            return result;
        }
    }
}
