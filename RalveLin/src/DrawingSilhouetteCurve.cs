using System;
using System.Runtime.CompilerServices;
using RalveLin.GeoObject;

namespace RalveLin
{
    /// <summary>
    /// One silhouette (contour) curve of a face as seen in a projection, with the layer it is drawn on.
    /// Branch numbers the curves that one face gives; face and branch give the curve's drawing id.
    /// </summary>
    internal sealed class DrawingSilhouetteCurve
    {
        private sealed class FaceId
        {
            public Guid Id;
        }
        private static readonly ConditionalWeakTable<object, DrawingSilhouetteCurve> byCurve = new ConditionalWeakTable<object, DrawingSilhouetteCurve>();
        private static readonly ConditionalWeakTable<Face, FaceId> faceIds = new ConditionalWeakTable<Face, FaceId>();

        public DrawingSilhouetteCurve(Attribute.Layer layer, ICurve curve, Face sourceFace, Projection projection, int branch)
        {
            Layer = layer;
            Curve = curve;
            SourceFace = sourceFace;
            Projection = projection;
            Branch = branch;
            if (curve != null)
            {
                byCurve.Remove(curve);
                byCurve.Add(curve, this);
            }
        }
        public Attribute.Layer Layer { get; }
        public ICurve Curve { get; }
        public Face SourceFace { get; }
        public Projection Projection { get; }
        public int Branch { get; }

        /// <summary>
        /// The silhouette that <paramref name="curve"/> (a curve object made by a silhouette) belongs to.
        /// </summary>
        public static bool TryGet(object curve, out DrawingSilhouetteCurve silhouette)
        {
            silhouette = null;
            return curve != null && byCurve.TryGetValue(curve, out silhouette);
        }
        /// <summary>
        /// The id of this silhouette in drawings: the same for every silhouette of the same face and branch.
        /// Guid.Empty if the face has no id yet and <paramref name="create"/> is false.
        /// </summary>
        public Guid GetDrawingId(bool create)
        {
            if (SourceFace == null) return Guid.Empty;
            if (!faceIds.TryGetValue(SourceFace, out FaceId faceId))
            {
                if (!create) return Guid.Empty;
                faceId = faceIds.GetValue(SourceFace, f => new FaceId { Id = Guid.NewGuid() });
            }
            byte[] bytes = faceId.Id.ToByteArray();
            byte[] branch = BitConverter.GetBytes(Branch);
            for (int i = 0; i < branch.Length; ++i) bytes[i] ^= branch[i];
            return new Guid(bytes);
        }
    }
}
