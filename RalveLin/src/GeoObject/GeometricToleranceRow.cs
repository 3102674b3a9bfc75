using System.Linq;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// One row of a feature control frame: the tolerance value (with an optional diameter sign and
    /// material condition) and up to three datum references.
    /// </summary>
    public sealed class GeometricToleranceRow
    {
        public string Tolerance { get; set; } = string.Empty;
        public bool Diameter { get; set; }
        public MaterialCondition Modifier { get; set; }
        /// <summary>The primary, secondary and tertiary datum references (three entries, empty identifiers where unused).</summary>
        public GeometricToleranceDatumReference[] DatumReferences { get; set; } =
        {
            new GeometricToleranceDatumReference(), new GeometricToleranceDatumReference(), new GeometricToleranceDatumReference()
        };

        public GeometricToleranceRow Clone()
        {
            GeometricToleranceRow res = (GeometricToleranceRow)MemberwiseClone();
            res.DatumReferences = DatumReferences?.Select(d => d?.Clone()).ToArray();
            return res;
        }
    }
}
