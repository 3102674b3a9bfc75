namespace RalveLin.Actions
{
    /// <summary>
    /// Values shared by the construct actions and remembered between them.
    /// </summary>
    public static class ConstrDefaults
    {
        /// <summary>Text height of new texts.</summary>
        public static double DefaultTextSize { get; set; } = 3.5;

        /// <summary>Where new dimension lines go until the user places them.</summary>
        public static GeoPoint DefaultDimPoint { get; set; } = GeoPoint.Origin;
    }
}
