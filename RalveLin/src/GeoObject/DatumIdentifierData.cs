using System;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// The data of a datum identifier symbol (a letter in a box, attached to a feature).
    /// </summary>
    [Serializable]
    public class DatumIdentifierData
    {
        public string Identifier { get; set; } = "A";

        public DatumIdentifierData Clone() => (DatumIdentifierData)MemberwiseClone();
    }
}
