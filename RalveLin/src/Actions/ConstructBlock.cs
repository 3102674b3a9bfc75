/*
 * Three interactive commands: one turns a preview text into a block attribute definition, BLOCK
 * replaces a selection with a reference to a new named block, and WBLOCK writes copies of a
 * selection to a file. Each command builds input objects whose get and set handlers read and write
 * private fields. In the attribute command, every set handler calls UpdateText, so the preview and
 * its stored definition stay in step with the fields. BLOCK and WBLOCK copy the selection and
 * default the base point in their constructors, then hand the fields to BlockCommandOperations in
 * OnDone; on escape they reselect whichever sources their model still owns.
 */
using System;
using System.Collections.Generic;
using System.IO;
using RalveLin.GeoObject;
using RalveLin.Substitutes;
using Path = System.IO.Path;

namespace RalveLin.Actions
{
    /// <summary>
    /// Interactive command that turns a preview text into a block attribute definition, with tag,
    /// prompt, default value, position, style and flags.
    /// </summary>
    internal sealed class ConstructBlockAttributeDefinition : ConstructAction
    {
        /// <summary>
        /// The preview text is also the active object. UpdateText writes every field into it, so it
        /// is the only place the finished definition lives when the command ends.
        /// </summary>
        private Text text;
        private string tag;
        private string prompt;
        private string defaultValue;
        private GeoPoint insertionPoint;
        private double textHeight;
        private bool hidden;
        private bool constant;
        private bool verify;
        private bool preset;
        private bool multiLine;
        /// <summary>
        /// Kept as a field, not a local, because OnDone reports the missing-tag error on this
        /// input.
        /// </summary>
        private StringInput tagInput;

        public override string GetID() => "Construct.BlockAttributeDefinition";
        public override bool AutoRepeat() => false;

        public override void OnSetAction()
        {
            TitleId = "MenuId.Constr.Block.AttributeDefinition";
            // The text starts at the active drawing plane's location, with the default text size
            // as its height until project settings override it.
            insertionPoint = ActiveDrawingPlane.Location;
            textHeight = (double)ConstrDefaults.DefaultTextSize;
            tag = string.Empty;
            prompt = string.Empty;
            defaultValue = string.Empty;

            text = Text.Construct();
            // Lines run along the drawing plane's X direction and glyphs stand along its Y
            // direction, so the preview lies in the active plane.
            text.LineDirection = ActiveDrawingPlane.DirectionX;
            text.GlyphDirection = ActiveDrawingPlane.DirectionY;
            text.Location = insertionPoint;
            // Without a project, the stored height and Arial are used; with one, the project
            // defaults set the height.
            if (Frame.Project != null)
            {
                Frame.Project.ApplyDefaultTextSettings(text);
                // The height is read back from the text so the height input starts at the
                // project's default and not at the stored size.
                textHeight = text.TextSize;
            }
            else
            {
                text.TextSize = textHeight;
                text.Font = "Arial";
            }
            // UpdateText runs before the text becomes the active object, so the first preview
            // already shows "TAG" at the chosen height.
            UpdateText();
            ActiveObject = text;

            tagInput = new StringInput("Block.Attribute.Tag");
            tagInput.GetStringEvent += () => tag;
            // Only the tag is trimmed on entry, and null becomes empty; prompt and default value
            // are kept exactly as typed.
            tagInput.SetStringEvent += value => { tag = value?.Trim() ?? string.Empty; UpdateText(); };

            var promptInput = new StringInput("Block.Attribute.Prompt");
            promptInput.GetStringEvent += () => prompt;
            promptInput.SetStringEvent += value => { prompt = value ?? string.Empty; UpdateText(); };
            promptInput.Optional = true;

            var defaultInput = new StringInput("Block.Attribute.DefaultValue");
            defaultInput.GetStringEvent += () => defaultValue;
            defaultInput.SetStringEvent += value => { defaultValue = value ?? string.Empty; UpdateText(); };
            defaultInput.Optional = true;

            var positionInput = new GeoPointInput("Block.Attribute.Position", insertionPoint);
            positionInput.GetGeoPointEvent += () => insertionPoint;
            positionInput.SetGeoPointEvent += value => { insertionPoint = value; UpdateText(); };
            positionInput.DefinesBasePoint = true;

            var textHeightInput = new LengthInput("Block.Attribute.TextHeight");
            textHeightInput.GetLengthEvent += () => textHeight;
            textHeightInput.SetLengthEvent += value =>
            {
                // A height of zero or less is rejected, and returning false keeps the previous
                // value.
                if (value <= Precision.eps) return false;
                textHeight = value;
                UpdateText();
                return true;
            };
            // Mouse input arriving while the height input is active is passed to the position
            // input.
            textHeightInput.ForwardMouseInputTo = positionInput;

            var horizontalInput = new MultipleChoiceInput(
                "Block.Attribute.HorizontalAlignment",
                "Block.Attribute.HorizontalAlignment.Values",
                (int)text.LineAlignment);
            horizontalInput.GetChoiceEvent += () => (int)text.LineAlignment;
            horizontalInput.SetChoiceEvent += value =>
            {
                text.LineAlignment = (Text.LineAlignMode)value;
                UpdateText();
            };
            horizontalInput.Optional = true;

            var verticalInput = new MultipleChoiceInput(
                "Block.Attribute.VerticalAlignment",
                "Block.Attribute.VerticalAlignment.Values",
                (int)text.Alignment);
            verticalInput.GetChoiceEvent += () => (int)text.Alignment;
            verticalInput.SetChoiceEvent += value =>
            {
                text.Alignment = (Text.AlignMode)value;
                UpdateText();
            };
            verticalInput.Optional = true;

            // Without a project the list starts empty and is filled with one entry below.
            List<string> fontChoices = Frame.Project != null
                ? new List<string>(Frame.Project.GetTextFontChoices())
                : new List<string>();
            // The only entry is the text's own font, or "Arial" when it has none, so the list is
            // never empty.
            if (fontChoices.Count == 0) fontChoices.Add(string.IsNullOrWhiteSpace(text.Font) ? "Arial" : text.Font);
            // Matching ignores case under the current culture, so "arial" in the list matches a
            // text font "Arial".
            int currentFontIndex = fontChoices.FindIndex(font =>
                string.Equals(font, text.Font, StringComparison.CurrentCultureIgnoreCase));
            // A font missing from the list is inserted first, so the choice input always has a
            // valid selected index.
            if (currentFontIndex < 0)
            {
                string currentFont = string.IsNullOrWhiteSpace(text.Font) ? "Arial" : text.Font;
                fontChoices.Insert(0, currentFont);
                text.Font = currentFont;
                currentFontIndex = 0;
            }
            var fontInput = new MultipleChoiceInput("Block.Attribute.Font", fontChoices.ToArray(), currentFontIndex);
            // If the text's font is no longer in the list, FindIndex gives -1 and the getter
            // reports index 0 instead.
            fontInput.GetChoiceEvent += () => System.Math.Max(0, fontChoices.FindIndex(font =>
                string.Equals(font, text.Font, StringComparison.CurrentCultureIgnoreCase)));
            fontInput.SetChoiceEvent += value =>
            {
                // Indices outside the list are ignored, so the font stays as it was.
                if (value < 0 || value >= fontChoices.Count) return;
                text.Font = fontChoices[value];
                UpdateText();
            };
            fontInput.Optional = true;
            // Style inputs write directly to the text's properties; UpdateText then only re-syncs
            // location, size, string and definition data.
            var boldInput = CreateTextStyleInput("Block.Attribute.Bold", () => text.Bold, value => text.Bold = value);
            var italicInput = CreateTextStyleInput("Block.Attribute.Italic", () => text.Italic, value => text.Italic = value);
            var underlineInput = CreateTextStyleInput("Block.Attribute.Underline", () => text.Underline, value => text.Underline = value);
            var strikeoutInput = CreateTextStyleInput("Block.Attribute.Strikeout", () => text.Strikeout, value => text.Strikeout = value);

            // Flags live in fields and are merged into BlockAttributeFlags only inside UpdateText.
            var hiddenInput = CreateFlagInput("Block.Attribute.Hidden", () => hidden, value => hidden = value);
            var constantInput = CreateFlagInput("Block.Attribute.Constant", () => constant, value => constant = value);
            var verifyInput = CreateFlagInput("Block.Attribute.Verify", () => verify, value => verify = value);
            var presetInput = CreateFlagInput("Block.Attribute.Preset", () => preset, value => preset = value);
            var multiLineInput = CreateFlagInput("Block.Attribute.MultiLine", () => multiLine, value => multiLine = value);

            SetInput(tagInput, promptInput, defaultInput, positionInput, textHeightInput,
                horizontalInput, verticalInput, fontInput,
                boldInput, italicInput, underlineInput, strikeoutInput,
                hiddenInput, constantInput, verifyInput, presetInput, multiLineInput);
            ShowAttributes = true;
            base.OnSetAction();
        }

        /// <summary>
        /// The initial value is read once from the getter when the input is built. Later reads go
        /// through the getter again, and every change is followed by UpdateText.
        /// </summary>
        private BooleanInput CreateFlagInput(string resourceId, Func<bool> getter, Action<bool> setter)
        {
            var input = new BooleanInput(resourceId, "Block.Attribute.Flag.Values", getter());
            input.GetBooleanEvent += () => getter();
            input.SetBooleanEvent += value => { setter(value); UpdateText(); };
            input.Optional = true;
            return input;
        }

        /// <summary>
        /// Same construction as CreateFlagInput; only the getters and setters passed in differ.
        /// </summary>
        private BooleanInput CreateTextStyleInput(string resourceId, Func<bool> getter, Action<bool> setter)
        {
            var input = new BooleanInput(resourceId, "Block.Attribute.Flag.Values", getter());
            input.GetBooleanEvent += () => getter();
            input.SetBooleanEvent += value => { setter(value); UpdateText(); };
            input.Optional = true;
            return input;
        }

        /// <summary>
        /// Rebuilds the preview text from every field. It shows the default value, otherwise the
        /// tag, otherwise "TAG", so the text is never empty.
        /// </summary>
        private void UpdateText()
        {
            if (text == null) return;
            text.Location = insertionPoint;
            text.TextSize = textHeight;
            // Example: tag "NR" with an empty default shows "NR"; with default "12" it shows "12";
            // with both blank it shows "TAG".
            text.TextString = string.IsNullOrWhiteSpace(defaultValue)
                ? string.IsNullOrWhiteSpace(tag) ? "TAG" : tag
                : defaultValue;
            // Each set field adds its bit; with hidden and preset set the result is Hidden |
            // Preset.
            var flags = BlockAttributeFlags.None;
            if (hidden) flags |= BlockAttributeFlags.Hidden;
            if (constant) flags |= BlockAttributeFlags.Constant;
            if (verify) flags |= BlockAttributeFlags.Verify;
            if (preset) flags |= BlockAttributeFlags.Preset;
            if (multiLine) flags |= BlockAttributeFlags.MultiLine;
            // Tag, prompt and default value are passed as stored, so an untrimmed prompt keeps its
            // spaces.
            text.SetBlockAttributeDefinition(tag, prompt, defaultValue, flags);
        }

        public override void OnDone()
        {
            // An empty tag keeps the command open with an error instead of finishing.
            tag = tag?.Trim();
            // Trimming again also turns a null tag into a null, which the check below rejects.
            if (string.IsNullOrWhiteSpace(tag))
            {
                tagInput.SetError(UserInterface.StringTable.GetString("Block.Attribute.Error.TagRequired"));
                return;
            }
            // Rewrites the definition with the trimmed tag before the command finishes.
            UpdateText();
            // The text style used becomes the default for the next text.
            Frame.Project?.CaptureDefaultTextSettings(text);
            base.OnDone();
        }
    }

    /// <summary>
    /// BLOCK command: asks for name, base point and component values, then replaces the selection
    /// with a reference.
    /// </summary>
    internal sealed class ConstructNamedBlock : ConstructAction
    {
        /// <summary>
        /// CreateNamedBlock rejects any source whose owner is not this model.
        /// </summary>
        private readonly Model model;
        private readonly GeoObjectList sourceObjects;
        private StringInput nameInput;
        private GeoPointInput basePointInput;
        private string blockName;
        private GeoPoint blockBasePoint;
        private PartsListComponentData componentValues;
        /// <summary>
        /// AddInputs fills this list with one string input per parts-list column value.
        /// </summary>
        private readonly List<StringInput> componentValueInputs = new List<StringInput>();

        internal ConstructNamedBlock(Model model, GeoObjectList sourceObjects)
        {
            this.model = model;
            // The selection is copied, so later changes to the caller's list do not change what is
            // grouped.
            this.sourceObjects = sourceObjects?.Clone() ?? new GeoObjectList();
            // Example: a selection spanning (0,0,0) to (10,4,0) defaults the base point to
            // (5,2,0).
            BoundingCube extent = this.sourceObjects.GetExtent();
            // Defaults the base point to the centre of the selection's extent, or the origin when
            // the extent is empty.
            blockBasePoint = extent.IsEmpty ? GeoPoint.Origin : extent.GetCenter();
            ChangeTabInControlCenter = true;
        }

        public override string GetID() => "Construct.NamedBlock";
        public override bool AutoRepeat() => false;

        public override void OnSetAction()
        {
            TitleId = "MenuId.Block";
            // No preview object is shown while BLOCK asks for its inputs.
            ShowActiveObject = false;
            // The proposed name is unique in the project, so accepting it unchanged passes the
            // duplicate check in OnDone.
            blockName = Frame.Project.GetUniqueBlockName();

            nameInput = new StringInput("Block.Command.Name");
            nameInput.GetStringEvent += () => blockName;
            // Stored untrimmed; trimming happens once in OnDone.
            nameInput.SetStringEvent += value => blockName = value;

            basePointInput = new GeoPointInput("Block.Command.BasePoint", blockBasePoint);
            basePointInput.GetGeoPointEvent += () => blockBasePoint;
            basePointInput.SetGeoPointEvent += value => blockBasePoint = value;

            var columns = Frame.Project.PartsListColumns;
            // Component values are seeded from the project, the selection and the project's
            // columns. Their inputs are appended after name and base point, so they follow them in
            // the input order.
            componentValues = BlockPartsListInputOperations.CreateInitialValues(
                Frame.Project, sourceObjects, columns);
            var inputs = new List<object> { nameInput, basePointInput };
            BlockPartsListInputOperations.AddInputs(
                inputs, componentValueInputs, componentValues, columns);
            SetInput(inputs.ToArray());
            base.OnSetAction();
        }

        public override void OnDone()
        {
            // These checks repeat the ones in CreateNamedBlock so a bad name shows as an error on
            // the name input instead of as an exception message box.
            string name = blockName?.Trim();
            if (string.IsNullOrWhiteSpace(name))
            {
                // Name errors keep the command open so the user can correct the name.
                ResetInputObjectsForRepeat(nameInput);
                nameInput.SetError(UserInterface.StringTable.GetString("Block.Error.NameRequired"));
                return;
            }
            if (Frame.Project.FindBlockDefinition(name) != null)
            {
                ResetInputObjectsForRepeat(nameInput);
                nameInput.SetError(UserInterface.StringTable.GetString("Block.Error.NameExists"));
                return;
            }

            try
            {
                BlockRef createdReference;
                // All model and project changes share one undo frame, so one undo reverses the
                // whole block creation.
                using (Frame.Project.Undo.UndoFrame)
                {
                    createdReference = BlockCommandOperations.CreateNamedBlock(
                        Frame.Project, model, sourceObjects, name, blockBasePoint, componentValues);
                }
                // base.OnDone runs after the undo frame has closed, and only when creation
                // succeeded.
                base.OnDone();
                // Select the inserted reference once the action has closed.
                if (Frame.ActiveAction is SelectObjectsAction selectAction)
                {
                    selectAction.SetSelectedObjects(new GeoObjectList(createdReference));
                }
            }
            catch (Exception ex)
            {
                Frame.UIService.ShowMessageBox(
                    UserInterface.StringTable.GetFormattedString("Block.Error.CreateFailed", ex.Message),
                    UserInterface.StringTable.GetString("MenuId.Block"),
                    MessageBoxButtons.OK);
                // On failure the command is cancelled, which also restores the original selection.
                OnEscape();
            }
        }

        /// <summary>
        /// The base class handles escape first, and the selection is restored after it.
        /// </summary>
        public override bool OnEscape(object sender)
        {
            bool result = base.OnEscape(sender);
            RestoreSourceSelection();
            return result;
        }

        private void RestoreSourceSelection()
        {
            // Does nothing unless the action now active is a selection action.
            if (!(Frame.ActiveAction is SelectObjectsAction selectAction)) return;
            GeoObjectList toSelect = new GeoObjectList();
            foreach (IGeoObject source in sourceObjects)
            {
                // Reselects only sources still owned by the model; after a successful BLOCK they
                // have been removed.
                if (ReferenceEquals(source.Owner, model)) toSelect.Add(source);
            }
            selectAction.SetSelectedObjects(toSelect);
        }
    }

    /// <summary>
    /// WBLOCK command: writes copies of the selection to a file. The current model stays as it is.
    /// </summary>
    internal sealed class ConstructWriteBlock : ConstructAction
    {
        /// <summary>
        /// May be null; OnSetAction copes with that, and CreateWBlockProject then throws, which
        /// OnDone shows as a write error.
        /// </summary>
        private readonly Model model;
        private readonly GeoObjectList sourceObjects;
        private GeoPointInput basePointInput;
        private GeoPoint blockBasePoint;
        private PartsListComponentData componentValues;
        private readonly List<StringInput> componentValueInputs = new List<StringInput>();

        internal ConstructWriteBlock(Model model, GeoObjectList sourceObjects)
        {
            this.model = model;
            // Copies the selection and picks the base point exactly as the BLOCK command does.
            this.sourceObjects = sourceObjects?.Clone() ?? new GeoObjectList();
            BoundingCube extent = this.sourceObjects.GetExtent();
            blockBasePoint = extent.IsEmpty ? GeoPoint.Origin : extent.GetCenter();
            ChangeTabInControlCenter = true;
        }

        public override string GetID() => "Construct.WriteBlock";
        public override bool AutoRepeat() => false;

        public override void OnSetAction()
        {
            TitleId = "MenuId.WBlock";
            ShowActiveObject = false;
            basePointInput = new GeoPointInput("Block.Command.BasePoint", blockBasePoint);
            basePointInput.GetGeoPointEvent += () => blockBasePoint;
            basePointInput.SetGeoPointEvent += value => blockBasePoint = value;

            // Columns come from the model's project, else the frame's project, else a default set,
            // so the inputs can be built even without a project.
            Project sourceProject = model?.OwnerProject ?? Frame?.Project;
            var columns = sourceProject?.PartsListColumns ?? PartsListVariables.CreateDefaultColumns();
            componentValues = BlockPartsListInputOperations.CreateInitialValues(
                sourceProject, sourceObjects, columns);
            var inputs = new List<object> { basePointInput };
            BlockPartsListInputOperations.AddInputs(
                inputs, componentValueInputs, componentValues, columns);
            SetInput(inputs.ToArray());
            base.OnSetAction();
        }

        public override void OnDone()
        {
            // The dialog may change the file name and filter index through the ref arguments.
            int filterIndex = 0;
            string fileName = GetDefaultFileName();
            DialogResult result = Frame.UIService.ShowSaveFileDlg(
                "MenuId.WBlock", UserInterface.StringTable.GetString("MenuId.WBlock"),
                UserInterface.StringTable.GetString("File.RalveLin.Filter"), ref filterIndex, ref fileName);
            // Cancelling the dialog cancels the whole command.
            if (result != DialogResult.OK)
            {
                OnEscape();
                return;
            }
            // A name without an extension gets the native ".jdc".
            if (string.IsNullOrWhiteSpace(Path.GetExtension(fileName))) fileName += ".jdc";

            try
            {
                Project writeProject = BlockCommandOperations.CreateWBlockProject(
                    model, sourceObjects, blockBasePoint, componentValues);
                // If writing reports failure, the command stays open with no message.
                if (!writeProject.WriteToFile(fileName)) return;
                base.OnDone();
                // WBLOCK only copies, so after a write the sources are normally still owned by the
                // model and are reselected.
                RestoreSourceSelection();
            }
            catch (Exception ex)
            {
                Frame.UIService.ShowMessageBox(
                    UserInterface.StringTable.GetFormattedString("Block.Error.WriteFailed", ex.Message),
                    UserInterface.StringTable.GetString("MenuId.WBlock"),
                    MessageBoxButtons.OK);
            }
        }

        public override bool OnEscape(object sender)
        {
            bool result = base.OnEscape(sender);
            RestoreSourceSelection();
            return result;
        }

        /// <summary>
        /// Example: one reference to a block named "Door" suggests "Door.jdc"; any other selection
        /// suggests "WBlock.jdc".
        /// </summary>
        private string GetDefaultFileName()
        {
            // A single block reference suggests its block name as the file name.
            if (sourceObjects.Count == 1 && sourceObjects[0] is BlockRef reference &&
                !string.IsNullOrWhiteSpace(reference.ReferencedBlock?.Name))
            {
                return reference.ReferencedBlock.Name + ".jdc";
            }
            return "WBlock.jdc";
        }

        private void RestoreSourceSelection()
        {
            if (!(Frame.ActiveAction is SelectObjectsAction selectAction)) return;
            GeoObjectList toSelect = new GeoObjectList();
            foreach (IGeoObject source in sourceObjects)
            {
                // Sources removed from the model in the meantime are left out of the restored
                // selection.
                if (ReferenceEquals(source.Owner, model)) toSelect.Add(source);
            }
            selectAction.SetSelectedObjects(toSelect);
        }
    }
}
