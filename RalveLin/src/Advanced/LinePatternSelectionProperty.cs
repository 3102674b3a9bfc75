/*
 * Fills the choices with the names of a LinePatternList and preselects a pattern by name. When the
 * selection changes, it looks the chosen name up in the list again and raises
 * LinePatternChangedEvent with that pattern.
 */
using RalveLin.Attribute;
using RalveLin.UserInterface;

namespace RalveLin.Advanced
{
    /// <summary>
    /// An entry that selects a line pattern from a list.
    /// </summary>
    public class LinePatternSelectionProperty : MultipleChoiceProperty
    {
        public delegate void LinePatternChangedDelegate(LinePattern selected);

        public event LinePatternChangedDelegate LinePatternChangedEvent;

        private readonly LinePatternList linePatternList;

        public LinePatternSelectionProperty(string resourceId, LinePatternList linePatternList, LinePattern preselect) : base()
        {
            resourceIdInternal = resourceId;
            this.linePatternList = linePatternList;
            // A null list gives an empty choice array, so the loop below does not run.
            choices = new string[linePatternList?.Count ?? 0];
            for (int i = 0; i < choices.Length; i++) choices[i] = linePatternList[i].Name;
            selectedText = preselect?.Name;
        }

        protected override void OnSelectionChanged(string selected)
        {
            base.OnSelectionChanged(selected);
            // The lookup is by name, so the pattern reported is whatever Find returns for that
            // name; a null result raises no event.
            LinePattern lw = linePatternList?.Find(selected);
            if (lw != null) LinePatternChangedEvent?.Invoke(lw);
        }
    }
}
