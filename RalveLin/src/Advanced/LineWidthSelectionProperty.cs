/*
 * Fills the choices with the names of a LineWidthList and preselects a width by name. When the
 * selection changes, it looks the chosen name up in the list again and raises
 * LineWidthChangedEvent with that width.
 */
using RalveLin.Attribute;
using RalveLin.UserInterface;

namespace RalveLin.Advanced
{
    /// <summary>
    /// An entry that selects a line width from a list.
    /// </summary>
    public class LineWidthSelectionProperty : MultipleChoiceProperty
    {
        public delegate void LineWidthChangedDelegate(LineWidth selected);

        public event LineWidthChangedDelegate LineWidthChangedEvent;

        private readonly LineWidthList lineWidthList;

        public LineWidthSelectionProperty(string resourceId, LineWidthList lineWidthList, LineWidth preselect) : base()
        {
            resourceIdInternal = resourceId;
            this.lineWidthList = lineWidthList;
            // A null list gives an empty choice array, so the loop below does not run.
            choices = new string[lineWidthList?.Count ?? 0];
            for (int i = 0; i < choices.Length; i++) choices[i] = lineWidthList[i].Name;
            selectedText = preselect?.Name;
        }

        protected override void OnSelectionChanged(string selected)
        {
            base.OnSelectionChanged(selected);
            // The lookup is by name, so the width reported is whatever Find returns for that name;
            // a null result raises no event.
            LineWidth lw = lineWidthList?.Find(selected);
            if (lw != null) LineWidthChangedEvent?.Invoke(lw);
        }
    }
}
