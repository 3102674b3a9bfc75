using System;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// One datum reference of a tolerance row: the datum letter, its material condition and the id of
    /// the datum feature it was taken from (Guid.Empty when it was typed in).
    /// </summary>
    public sealed class GeometricToleranceDatumReference
    {
        public Guid DatumId { get; set; }
        public string Identifier { get; set; } = string.Empty;
        public MaterialCondition Modifier { get; set; }

        public GeometricToleranceDatumReference Clone()
        {
            return (GeometricToleranceDatumReference)MemberwiseClone();
        }
    }
}
