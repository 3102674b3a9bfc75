namespace RalveLin.GeoObject
{
    /// <summary>
    /// A curve that carries an orientation (a direction perpendicular to the curve) along its course.
    /// </summary>
    public interface IOrientation
    {
        GeoVector OrientationAt(double position);
    }
}
