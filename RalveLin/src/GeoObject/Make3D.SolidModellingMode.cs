namespace RalveLin.GeoObject
{
    public partial class Make3D
    {
        /// <summary>
        /// How a newly made solid is combined with the solids it touches.
        /// </summary>
        public enum SolidModellingMode
        {
            unite,
            subtract
        }
    }
}
