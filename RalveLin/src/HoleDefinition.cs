using System;
using System.Text.Json;

namespace RalveLin
{
    /// <summary>
    /// The shape of a hole: bore diameter and depth (or through), bottom, entry (counterbore or
    /// countersink) and an optional thread. Stored as JSON in the user data of the solid.
    /// </summary>
    public sealed class HoleDefinition
    {
        public string Kind { get; set; } = "";
        public string Designation { get; set; } = "";
        public double Diameter { get; set; } = 6.0;
        public bool Through { get; set; }
        public double Depth { get; set; } = 10.0;
        /// <summary>Flat bottom instead of a drill tip.</summary>
        public bool FlatBottom { get; set; }
        /// <summary>Included angle of the drill tip in degrees.</summary>
        public double TipAngle { get; set; } = 118.0;
        /// <summary>The entry: <see cref="HoleEntry.None"/>, 1 counterbore, 2 countersink.</summary>
        public int Entry { get; set; }
        public double EntryDiameter { get; set; }
        public double EntryDepth { get; set; }
        /// <summary>Included angle of the countersink in degrees.</summary>
        public double EntryAngle { get; set; } = 90.0;
        public ThreadSpecification Thread { get; set; }

        public string ToJson()
        {
            return JsonSerializer.Serialize(this);
        }

        public static HoleDefinition FromJson(string json)
        {
            if (string.IsNullOrEmpty(json)) throw new ArgumentException("穴の定義がありません。");
            return JsonSerializer.Deserialize<HoleDefinition>(json) ?? throw new ArgumentException("穴の定義を読み込めません。");
        }

        /// <summary>Throws ArgumentException when the dimensions can't make a hole.</summary>
        public void Validate()
        {
            if (!(Diameter > 0) || double.IsInfinity(Diameter))
                throw new ArgumentException("穴径は0より大きくしてください。");
            if (!Through && (!(Depth > 0) || double.IsInfinity(Depth)))
                throw new ArgumentException("穴の深さは0より大きくしてください。");
            if (!FlatBottom && !(TipAngle > 0 && TipAngle < 180))
                throw new ArgumentException("先端角は0°より大きく180°より小さくしてください。");
            if (Entry == 1 || Entry == 2)
            {
                if (!(EntryDiameter > Diameter) || double.IsInfinity(EntryDiameter))
                    throw new ArgumentException("座ぐり・皿の径は穴径より大きくしてください。");
                if (Entry == 1 && (!(EntryDepth > 0) || double.IsInfinity(EntryDepth)))
                    throw new ArgumentException("座ぐりの深さは0より大きくしてください。");
                if (Entry == 2 && !(EntryAngle > 0 && EntryAngle < 180))
                    throw new ArgumentException("皿の角度は0°より大きく180°より小さくしてください。");
            }
            Thread?.Validate(this);
        }
    }
}
