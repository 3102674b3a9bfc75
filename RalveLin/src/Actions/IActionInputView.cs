using RalveLin.Attribute;

namespace RalveLin.Actions
{
    /// <summary>
    /// A view in which actions take input and that can tell which layers it shows.
    /// </summary>
    public interface IActionInputView : IView
    {
        bool IsLayerVisible(Layer layer);
    }
}
