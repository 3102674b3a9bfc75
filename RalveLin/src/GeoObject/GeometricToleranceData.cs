using System.Linq;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// The contents of a geometric tolerance (feature control frame): the characteristic and one or two
    /// tolerance rows.
    /// </summary>
    public sealed class GeometricToleranceData
    {
        public GeometricCharacteristic Characteristic { get; set; } = GeometricCharacteristic.Position;
        /// <summary>At least one row.</summary>
        public GeometricToleranceRow[] Rows { get; set; } = { new GeometricToleranceRow() };

        public GeometricToleranceData Clone()
        {
            return new GeometricToleranceData
            {
                Characteristic = Characteristic,
                Rows = Rows?.Select(r => r?.Clone()).ToArray()
            };
        }
    }
}
