using System;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// Kept in the user data of a face (key "RalveLin.RememberFace") to remember the face of an original
    /// shell that it was made from. Copying the user data keeps the reference to the same original face.
    /// </summary>
    [Serializable]
    public class FaceReference : ICloneable
    {
        public FaceReference(Face face)
        {
            Face = face;
        }
        /// <summary>
        /// The remembered (original) face.
        /// </summary>
        public Face Face { get; }
        /// <summary>
        /// Returns this object: a copied face refers to the same original face.
        /// </summary>
        public object Clone()
        {
            return this;
        }
    }
}
