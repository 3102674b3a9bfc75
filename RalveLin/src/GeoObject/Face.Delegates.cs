namespace RalveLin.GeoObject
{
    public partial class Face
    {
        /// <summary>
        /// Delegate for a method of your own to influence the way the face is drawn.
        /// Return value <c>true</c>: the own PaintTo3D has been used, <c>false</c>: use the standard one.
        /// </summary>
        public delegate bool PaintTo3DDelegate(Face toPaint, IPaintTo3D paintTo3D);
        /// <summary>
        /// Delegate for a method that is called with a newly constructed Face.
        /// </summary>
        public delegate void ConstructedDelegate(Face justConstructed);
        /// <summary>
        /// Delegate for methods that construct and return a face.
        /// </summary>
        public delegate Face ConstructionDelegate();
    }
}
