namespace RalveLin.SheetMetal
{
    /// <summary>
    /// A serialized closed 2D contour removed from the flat blank of a rolled part,
    /// expressed in the blank's local frame. Notch=false requires the contour to lie
    /// completely inside the blank; Notch=true removes only the part of the contour
    /// that lies inside the blank.
    /// </summary>
    public sealed class SheetMetalLoftCut
    {
        /// <summary>
        /// Serialized SimpleShape; Capture stores one per hole and per notch loop, and Apply
        /// rejects a string that does not read back as one.
        /// </summary>
        public string Contour { get; set; }
        public bool Notch { get; set; }
    }
}
