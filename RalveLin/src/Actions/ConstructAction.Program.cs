using RalveLin.Attribute;
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    public abstract partial class ConstructAction
    {
        public delegate void ActionDoneDelegate(ConstructAction action, bool success);

        /// <summary>
        /// Raised once when the action leaves the frame: success is true when every required input was given
        /// (the action finished), false when it was cancelled.
        /// </summary>
        public event ActionDoneDelegate ActionDoneEvent;

        /// <summary>
        /// Raises <see cref="ActionDoneEvent"/>; called when the action is removed from its frame.
        /// </summary>
        protected void RaiseActionDone()
        {
            bool success = inputDefinitions != null && inputDefinitions.Length > 0;
            if (success)
            {
                foreach (InputObject input in inputDefinitions)
                {
                    if (!input.Fixed && !input.Optional && !input.ReadOnly && !(input is InputContainer)) success = false;
                }
            }
            ActionDoneDelegate handler = ActionDoneEvent;
            ActionDoneEvent = null;
            handler?.Invoke(this, success);
        }

        /// <summary>
        /// Gives the object under construction the project's current colour (by layer, by block or the current colour).
        /// </summary>
        public void ApplyCurrentColorToActiveObject()
        {
            ColorList list = Frame?.Project?.ColorList;
            if (list == null || !(ActiveObject is IColorDef colored)) return;
            ColorDef color = list.CurrentByLayer ? ColorDef.CDfromLayer : list.CurrentByBlock ? ColorDef.CDfromParent : list.Current;
            if (color != null) colored.ColorDef = color;
        }

        /// <summary>
        /// Gives the object under construction the project's current line width (by layer, by block = none, or the current one).
        /// </summary>
        public void ApplyCurrentLineWidthToActiveObject()
        {
            LineWidthList list = Frame?.Project?.LineWidthList;
            if (list == null || !(ActiveObject is ILineWidth withWidth)) return;
            if (list.CurrentByLayer) withWidth.LineWidth = LineWidth.LWfromLayer;
            else if (list.CurrentByBlock) withWidth.LineWidth = null;
            else if (list.Current != null) withWidth.LineWidth = list.Current;
        }

        /// <summary>
        /// Gives the object under construction the project's current line pattern (by layer, by block = none, or the current one).
        /// </summary>
        public void ApplyCurrentLinePatternToActiveObject()
        {
            LinePatternList list = Frame?.Project?.LinePatternList;
            if (list == null || !(ActiveObject is ILinePattern withPattern)) return;
            if (list.CurrentByLayer) withPattern.LinePattern = LinePattern.LPfromLayer;
            else if (list.CurrentByBlock) withPattern.LinePattern = null;
            else if (list.Current != null) withPattern.LinePattern = list.Current;
        }

        /// <summary>
        /// Puts the object under construction on the project's current layer.
        /// </summary>
        public void ApplyCurrentLayerToActiveObject()
        {
            Layer layer = Frame?.Project?.LayerList?.Current;
            if (layer == null || ActiveObject == null) return;
            ActiveObject.Layer = layer;
        }
    }
}
