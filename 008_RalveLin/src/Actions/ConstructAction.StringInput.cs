namespace RalveLin.Actions
{
    public abstract partial class ConstructAction
    {
        /// <summary>
        /// Input of a text, or of a file name (with a file dialog).
        /// </summary>
        public class StringInput : InputObject
        {
            public delegate void SetStringDelegate(string val);
            public delegate string GetStringDelegate();

            public event SetStringDelegate SetStringEvent;
            public event GetStringDelegate GetStringEvent;

            private string text;

            public StringInput(string resourceId) : base(resourceId)
            {
                ManualSelectionOnly = true;
            }

            public bool IsFileNameInput { get; set; }
            public string FileNameFilter { get; set; }
            /// <summary>The file dialog opens for reading (else for saving).</summary>
            public bool InitOpenFile { get; set; }
            /// <summary>The input that gets the focus after the file dialog.</summary>
            public InputObject FileDialogNextInput { get; set; }

            public string Content => GetStringEvent != null ? GetStringEvent() : text;

            public void ForceValue(string val)
            {
                if (ReadOnly) return;
                text = val;
                SetStringEvent?.Invoke(val);
                Fixed = true;
            }

            internal override string ValueText => Content ?? string.Empty;

            internal override UserInterface.IPropertyEntry GetPropertyEntry()
            {
                return new UserInterface.StringProperty(Content, resourceId)
                {
                    LabelText = LabelText,
                    ReadOnly = ReadOnly,
                    OnGetValue = () => Content,
                    OnSetValue = s =>
                    {
                        ForceValue(s);
                        constructAction?.KeyboardInputDone(this);
                    }
                };
            }
        }
    }
}
