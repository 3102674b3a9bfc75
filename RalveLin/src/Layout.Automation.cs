using RalveLin.Attribute;
using RalveLin.Shapes;

namespace RalveLin
{
    public partial class Layout
    {
        /// <summary>The model, projection and clipping area of the patch (view) with this index.</summary>
        public void GetPatch(int index, out Model model, out Projection projection, out Border area)
        {
            LayoutPatch patch = patches[index];
            model = patch.Model;
            projection = patch.Projection;
            area = patch.Area;
        }

        /// <summary>True if the patch with this index shows objects on <paramref name="layer"/>.</summary>
        public bool IsLayerVisible(int index, Layer layer)
        {
            return patches[index].IsLayerVisible(layer);
        }
    }
}
