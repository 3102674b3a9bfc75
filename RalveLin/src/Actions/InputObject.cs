using RalveLin.GeoObject;
using RalveLin.UserInterface;

namespace RalveLin.Actions
{
    public delegate void MouseClickDelegate(bool up, GeoPoint MousePosition, IView View);

    /// <summary>
    /// Base of the inputs of a <see cref="ConstructAction"/>: one value that the user gives by
    /// mouse or in the properties explorer.
    /// </summary>
    public abstract class InputObject
    {
        protected string resourceId;
        protected ConstructAction constructAction;
        private string labelText;

        protected InputObject(string resourceId)
        {
            this.resourceId = resourceId;
        }

        public string ResourceId => resourceId;

        /// <summary>The label shown in the properties explorer (default: from the string table).</summary>
        public string LabelText
        {
            get { return labelText ?? (resourceId == null ? string.Empty : StringTable.GetString(resourceId)); }
            set { labelText = value; }
        }

        /// <summary>The value is given and no longer follows the mouse.</summary>
        public bool Fixed { get; set; }

        /// <summary>The action may end without this value.</summary>
        public bool Optional { get; set; }

        /// <summary>The value is shown but can't be changed.</summary>
        public bool ReadOnly { get; set; }

        /// <summary>The value is only taken from the properties explorer, never from the mouse.</summary>
        public bool ManualSelectionOnly { get; set; }

        /// <summary>Mouse input while this input has the focus goes to that input instead.</summary>
        public InputObject ForwardMouseInputTo { get; set; }

        /// <summary>The error shown beside the input (null: none).</summary>
        public string ErrorText { get; private set; }

        public void SetError(string errorText)
        {
            bool changed = ErrorText != errorText;
            ErrorText = errorText;
            constructAction?.InputErrorSet(this, changed);
        }

        internal ConstructAction Action => constructAction;

        internal virtual void Init(ConstructAction constructAction)
        {
            this.constructAction = constructAction;
        }

        /// <summary>True if this input takes the mouse position as its value.</summary>
        internal virtual bool AcceptsMouseInput => !ManualSelectionOnly && !ReadOnly;

        /// <summary>Mouse input while this input has the focus; up: the button was released.</summary>
        internal virtual void OnMouse(Substitutes.MouseEventArgs e, bool up, IView vw) { }

        /// <summary>The entry of this input in the properties explorer.</summary>
        internal virtual IPropertyEntry GetPropertyEntry()
        {
            return new StringProperty(null, resourceId) { LabelText = LabelText, OnGetValue = () => ValueText, ReadOnly = true };
        }

        /// <summary>The value as shown in the properties explorer.</summary>
        internal virtual string ValueText => string.Empty;
    }
}
