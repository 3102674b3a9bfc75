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
            /// <summary>The file dialog (for a file to read) opens as soon as the action starts.</summary>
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

            /// <summary>
            /// Lets the user choose the file of a file name input in the file dialog: the chosen file becomes the value
            /// and the focus goes on to <see cref="FileDialogNextInput"/>. False when no file was chosen.
            /// </summary>
            internal bool ChooseFile()
            {
                IUIService ui = constructAction?.Frame?.UIService;
                if (ui == null || !IsFileNameInput || ReadOnly) return false;
                int filterIndex = 1;
                if (ui.ShowOpenFileDlg(resourceId, LabelText, FileNameFilter, ref filterIndex, out string fileName) != Substitutes.DialogResult.OK
                    || string.IsNullOrEmpty(fileName)) return false;
                ForceValue(fileName);
                constructAction.KeyboardInputDone(this);
                if (FileDialogNextInput != null && constructAction.IsActive) constructAction.SetFocus(FileDialogNextInput, false);
                return true;
            }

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
