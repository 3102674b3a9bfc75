/*
 * Holds surface-finish symbol settings as a mutable set of properties, with defaults set in the
 * constructor, a Clone that copies every property, and JSON reading and writing through
 * IJsonSerialize. Clone and SetObjectData never leave the string properties null, and the symbol
 * scale passes through NormalizeScale on clone, write and read. GetLaySymbol maps a lay direction
 * to the character drawn for it.
 */
using System;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// A serializable copy of surface-finish metadata.
    /// </summary>
    [Serializable]
    public sealed class SurfaceFinishData : IJsonSerialize
    {
        public const double DefaultSymbolHeight = 18.0;
        public const double DefaultReferenceLineLengthFactor = 1.15;
        public const double ReferenceTextStartFactor = 0.5;
        public const double ReferenceTextEndPaddingFactor = 0.15;

        /// <summary>
        /// All text fields start empty rather than null, and the scale starts at 1.0.
        /// HasRequirements and AllAround start false, and LayDirection starts at its enum default.
        /// </summary>
        public SurfaceFinishData()
        {
            Standard = SurfaceFinishStandard.CurrentJis;
            SymbolType = SurfaceFinishSymbolType.MaterialRemovalRequired;
            LegacyGrade = LegacySurfaceFinishGrade.Normal;
            PlacementMode = SurfaceFinishPlacementMode.Direct;
            ParameterA = string.Empty;
            ParameterB = string.Empty;
            ProcessingMethod = string.Empty;
            MachiningAllowance = string.Empty;
            RemovalInstruction = string.Empty;
            SymbolScale = 1.0;
        }

        public SurfaceFinishStandard Standard { get; set; }
        public SurfaceFinishSymbolType SymbolType { get; set; }
        public LegacySurfaceFinishGrade LegacyGrade { get; set; }
        public SurfaceFinishPlacementMode PlacementMode { get; set; }
        public bool HasRequirements { get; set; }
        public bool AllAround { get; set; }
        public string ParameterA { get; set; }
        public string ParameterB { get; set; }
        public string ProcessingMethod { get; set; }
        public SurfaceLayDirection LayDirection { get; set; }
        public string MachiningAllowance { get; set; }
        public string RemovalInstruction { get; set; }
        public double SymbolScale { get; set; }

        /// <summary>
        /// Null strings become empty, and an invalid scale becomes 1.0. For example, cloning an
        /// instance with SymbolScale 0 yields SymbolScale 1.0.
        /// </summary>
        public SurfaceFinishData Clone()
        {
            return new SurfaceFinishData
            {
                Standard = Standard,
                SymbolType = SymbolType,
                LegacyGrade = LegacyGrade,
                PlacementMode = PlacementMode,
                HasRequirements = HasRequirements,
                AllAround = AllAround,
                ParameterA = ParameterA ?? string.Empty,
                ParameterB = ParameterB ?? string.Empty,
                ProcessingMethod = ProcessingMethod ?? string.Empty,
                LayDirection = LayDirection,
                MachiningAllowance = MachiningAllowance ?? string.Empty,
                RemovalInstruction = RemovalInstruction ?? string.Empty,
                SymbolScale = NormalizeScale(SymbolScale)
            };
        }

        /// <summary>
        /// Strings are written as stored, but the scale is normalized first, so a NaN scale is
        /// written as 1.0.
        /// </summary>
        public void GetObjectData(IJsonWriteData data)
        {
            data.AddProperty("Standard", Standard);
            data.AddProperty("SymbolType", SymbolType);
            data.AddProperty("LegacyGrade", LegacyGrade);
            data.AddProperty("PlacementMode", PlacementMode);
            data.AddProperty("HasRequirements", HasRequirements);
            data.AddProperty("AllAround", AllAround);
            data.AddProperty("ParameterA", ParameterA);
            data.AddProperty("ParameterB", ParameterB);
            data.AddProperty("ProcessingMethod", ProcessingMethod);
            data.AddProperty("LayDirection", LayDirection);
            data.AddProperty("MachiningAllowance", MachiningAllowance);
            data.AddProperty("RemovalInstruction", RemovalInstruction);
            data.AddProperty("SymbolScale", NormalizeScale(SymbolScale));
        }

        /// <summary>
        /// Null strings read back as empty. If the scale value read is 0, negative or non-finite,
        /// NormalizeScale turns it into 1.0.
        /// </summary>
        public void SetObjectData(IJsonReadData data)
        {
            Standard = data.GetPropertyOrDefault<SurfaceFinishStandard>("Standard");
            SymbolType = data.GetPropertyOrDefault<SurfaceFinishSymbolType>("SymbolType");
            LegacyGrade = data.GetPropertyOrDefault<LegacySurfaceFinishGrade>("LegacyGrade");
            PlacementMode = data.GetPropertyOrDefault<SurfaceFinishPlacementMode>("PlacementMode");
            HasRequirements = data.GetPropertyOrDefault<bool>("HasRequirements");
            AllAround = data.GetPropertyOrDefault<bool>("AllAround");
            ParameterA = data.GetPropertyOrDefault<string>("ParameterA") ?? string.Empty;
            ParameterB = data.GetPropertyOrDefault<string>("ParameterB") ?? string.Empty;
            ProcessingMethod = data.GetPropertyOrDefault<string>("ProcessingMethod") ?? string.Empty;
            LayDirection = data.GetPropertyOrDefault<SurfaceLayDirection>("LayDirection");
            MachiningAllowance = data.GetPropertyOrDefault<string>("MachiningAllowance") ?? string.Empty;
            RemovalInstruction = data.GetPropertyOrDefault<string>("RemovalInstruction") ?? string.Empty;
            SymbolScale = NormalizeScale(data.GetPropertyOrDefault<double>("SymbolScale"));
        }

        /// <summary>
        /// Returns the value unchanged only if it is finite and greater than Precision.eps. For
        /// example, 0.5 is kept, while 0, -2, NaN and infinity all become 1.0.
        /// </summary>
        public static double NormalizeScale(double value)
        {
            return double.IsFinite(value) && value > Precision.eps ? value : 1.0;
        }

        /// <summary>
        /// Covers seven lay directions; any other value, including undefined enum values, yields an
        /// empty string.
        /// </summary>
        public static string GetLaySymbol(SurfaceLayDirection direction)
        {
            switch (direction)
            {
                case SurfaceLayDirection.Parallel:
                    return "=";
                case SurfaceLayDirection.Perpendicular:
                    return "⊥";
                case SurfaceLayDirection.Crossed:
                    return "X";
                case SurfaceLayDirection.Multidirectional:
                    return "M";
                case SurfaceLayDirection.Circular:
                    return "C";
                case SurfaceLayDirection.Radial:
                    return "R";
                case SurfaceLayDirection.Particulate:
                    return "P";
                default:
                    return string.Empty;
            }
        }
    }
}
