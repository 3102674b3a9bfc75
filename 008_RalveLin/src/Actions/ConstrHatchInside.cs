namespace RalveLin.Actions
{
    /// <summary>
    /// Hatching the region around a point.
    /// </summary>
    public static class ConstrHatchInside
    {
        /// <summary>Which region around the point is found: the smallest, without holes, or the hull.</summary>
        public enum HatchMode
        {
            simple,
            excludeHoles,
            includeHoles,
            hull
        }
    }
}
