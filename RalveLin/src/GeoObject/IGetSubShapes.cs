namespace RalveLin.GeoObject
{
    /// <summary>
    /// Marks the B-rep objects (solid, shell, face) that consist of sub shapes (shells, faces, edges).
    /// </summary>
    public interface IGetSubShapes
    {
    }
}
