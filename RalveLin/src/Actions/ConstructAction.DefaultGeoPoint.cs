namespace RalveLin.Actions
{
    public abstract partial class ConstructAction
    {
        /// <summary>
        /// A point remembered between runs of an action (the last value given).
        /// </summary>
        public class DefaultGeoPoint
        {
            public DefaultGeoPoint()
            {
            }

            public DefaultGeoPoint(GeoPoint startValue)
            {
                Point = startValue;
            }

            public GeoPoint Point { get; set; }
        }
    }
}
