namespace RalveLin
{
    public static class IOctTreeInsertableExtensions
    {
        /// <summary>
        /// Hit test against a rectangle of the projection's 2D world coordinates.
        /// </summary>
        public static bool HitTest(this IOctTreeInsertable item, Projection projection, BoundingRect rect, bool onlyInside)
        {
            return item.HitTest(new Projection.PickArea(projection, rect), onlyInside);
        }
    }
}
