/*
 * Runs an interactive command that places a reference to a block definition, taken from the
 * project's named definitions or read from a file, with an insertion point, three scale factors, a
 * rotation and an explode option. OnSetAction builds the inputs, and each input's setter stores
 * its field and calls UpdatePreview. UpdatePreview rebuilds the preview reference held in
 * ActiveObject from ResolveDefinition. The mouse handlers expose the current view only while the
 * base handler runs, so picking an insertion point with the mouse can align a dynamic block to a
 * curve. OnDone builds the final reference, may ask for attribute values, registers any
 * definitions it needs and adds the result to a model within one undo frame.
 */
using System;
using System.Collections.Generic;
using RalveLin.GeoObject;
using RalveLin.Substitutes;
using RalveLin.UserInterface;

namespace RalveLin.Actions
{
    /// <summary>
    /// Inserts an existing block definition, or a block definition loaded from a file.
    /// </summary>
    internal sealed class ConstructInsertBlock : ConstructAction
    {
        /// <summary>
        /// These are the indices of the source choice; SetSourceMode maps any other value to
        /// SourceBlock, so sourceMode holds only these two.
        /// </summary>
        private const int SourceBlock = 0;
        private const int SourceFile = 1;
        /// <summary>
        /// The explode choice is read from this settings key when the command is created and
        /// written back whenever it changes, so later insertions start with it.
        /// </summary>
        private const string ExplodeSetting = "Insert.ExplodeOnInsert";

        /// <summary>
        /// Named project definitions sorted by name; blockIndex indexes this list, and blockNames
        /// holds the same names in the same order.
        /// </summary>
        private readonly List<Block> blockDefinitions;
        /// <summary>
        /// When there are no definitions this holds a single placeholder text, so the block choice
        /// still has an entry to show.
        /// </summary>
        private readonly string[] blockNames;
        /// <summary>
        /// Static, so the next insert command starts in the source mode that was last used.
        /// </summary>
        private static int lastSourceMode;

        private ConstructAction.MultipleChoiceInput sourceInput;
        private ConstructAction.MultipleChoiceInput blockInput;
        private ConstructAction.StringInput fileInput;
        private ConstructAction.GeoPointInput insertionPointInput;
        private ConstructAction.DoubleInput scaleXInput;
        private ConstructAction.DoubleInput scaleYInput;
        private ConstructAction.DoubleInput scaleZInput;
        private ConstructAction.AngleInput rotationInput;
        private ConstructAction.BooleanInput explodeInput;

        private bool explodeOnInsert;
        private int sourceMode;
        private int blockIndex;
        private string fileName;
        /// <summary>
        /// The definition read from fileName; it stays null while no file is named or when reading
        /// failed.
        /// </summary>
        private Block fileDefinition;
        // the layers the project had before the command; a file's definition adds those it brings in as it is read
        private readonly int knownLayers;
        private GeoPoint insertionPoint;
        private double scaleX;
        private double scaleY;
        private double scaleZ;
        private Angle rotation;
        private Plane insertionPlane;
        /// <summary>
        /// The mouse event and view are set by the mouse handlers, and the view is cleared when the
        /// base handler returns. A point typed in while no view is set therefore never attempts
        /// curve alignment.
        /// </summary>
        private RalveLin.Substitutes.MouseEventArgs placementMouse;
        private IView placementView;
        /// <summary>
        /// Set when the insertion point was picked on a curve, and cleared by any change of
        /// rotation, source, block or file, so an explicit choice overrides the alignment.
        /// </summary>
        private bool alignToCurve;
        private bool reverseAlignment;
        private GeoPoint alignmentPoint;
        private GeoVector alignmentTangent;

        internal ConstructInsertBlock(Project project)
        {
            explodeOnInsert = Settings.GlobalSettings.GetBoolValue(ExplodeSetting, false);
            knownLayers = project.LayerList.Count;
            blockDefinitions = new List<Block>();
            foreach (IGeoObject item in project.SymbolList)
            {
                // Definitions with blank names are left out, since the choice lists them by name.
                if (item is Block block && !string.IsNullOrWhiteSpace(block.Name))
                    blockDefinitions.Add(block);
            }
            blockDefinitions.Sort((first, second) => string.Compare(first.Name, second.Name, StringComparison.CurrentCultureIgnoreCase));

            // Without named definitions, file mode is forced, because the block choice would have
            // nothing valid to select.
            if (blockDefinitions.Count == 0)
            {
                blockNames = new[] { StringTable.GetString("Insert.NoBlocks") };
                sourceMode = SourceFile;
            }
            else
            {
                blockNames = blockDefinitions.ConvertAll(block => block.Name).ToArray();
                // A remembered file mode is kept; any other remembered value starts in block mode.
                sourceMode = lastSourceMode == SourceFile ? SourceFile : SourceBlock;
            }
            // The mode is stored even when it was forced to file mode, so the next command starts
            // from it too.
            lastSourceMode = sourceMode;

            insertionPoint = GeoPoint.Origin;
            scaleX = 1.0;
            scaleY = 1.0;
            scaleZ = 1.0;
            rotation = new Angle(0.0);
            ChangeTabInControlCenter = true;
        }

        public override string GetID() => "Construct.InsertBlock";

        public override bool AutoRepeat() => false;

        public override void OnSetAction()
        {
            TitleId = "MenuId.Insert";
            // An invalid active drawing plane falls back to the XY plane, and the insertion point
            // starts at the plane's origin rather than the constructor's origin.
            insertionPlane = ActiveDrawingPlane.IsValid() ? ActiveDrawingPlane : Plane.XYPlane;
            insertionPoint = insertionPlane.Location;

            sourceInput = new ConstructAction.MultipleChoiceInput("Insert.Source", "Insert.Source.Values", sourceMode);
            sourceInput.GetChoiceEvent += () => sourceMode;
            sourceInput.SetChoiceEvent += SetSourceMode;
            sourceInput.Optional = true;

            blockInput = new ConstructAction.MultipleChoiceInput("Insert.Block", blockNames, blockIndex);
            blockInput.GetChoiceEvent += () => blockIndex;
            blockInput.SetChoiceEvent += SetBlockIndex;

            fileInput = new ConstructAction.StringInput("Insert.File");
            fileInput.IsFileNameInput = true;
            // This is set only when the command starts in file mode.
            fileInput.InitOpenFile = sourceMode == SourceFile;
            fileInput.FileNameFilter = StringTable.GetString("File.RalveLin.Filter") + "|" +
                                       StringTable.GetString("File.Dwg.Filter") + "|" +
                                       StringTable.GetString("File.Dxf.Filter");
            fileInput.GetStringEvent += () => fileName ?? string.Empty;
            fileInput.SetStringEvent += SetFileName;

            insertionPointInput = new ConstructAction.GeoPointInput("Insert.InsertionPoint", insertionPoint);
            insertionPointInput.GetGeoPointEvent += () => insertionPoint;
            insertionPointInput.SetGeoPointEvent += value =>
            {
                insertionPoint = value;
                // Alignment is tried only during a mouse handler, only when the preview has an
                // alignment parameter, and only if the pick on a curve succeeds. The && chain
                // stops at the first false test, so TryPick runs only when both earlier tests
                // pass. TryPick fills alignmentPoint and alignmentTangent.
                alignToCurve = placementView != null && HasAlignment(ActiveObject as BlockRef) &&
                               DynamicAlignmentPicking.TryPick(placementView, new System.Drawing.Point(placementMouse.X, placementMouse.Y),
                                                               ActiveObject as BlockRef, insertionPlane, out alignmentPoint, out alignmentTangent);
                // Holding Control while placing reverses the direction of the alignment passed to
                // AlignDynamicBlock.
                reverseAlignment = (Frame.UIService.ModifierKeys & Keys.Control) != 0;
                UpdatePreview();
            };
            insertionPointInput.DefinesBasePoint = true;
            insertionPointInput.KeepFocusUntilFixed = true;
            fileInput.FileDialogNextInput = insertionPointInput;

            scaleXInput = CreateScaleInput("Insert.ScaleX", () => scaleX, value => scaleX = value);
            scaleYInput = CreateScaleInput("Insert.ScaleY", () => scaleY, value => scaleY = value);
            scaleZInput = CreateScaleInput("Insert.ScaleZ", () => scaleZ, value => scaleZ = value);

            rotationInput = new ConstructAction.AngleInput("Insert.Rotation", rotation);
            rotationInput.GetAngleEvent += () => rotation;
            rotationInput.SetAngleEvent += value =>
            {
                rotation = value;
                // A rotation entered explicitly replaces any curve alignment.
                alignToCurve = false;
                UpdatePreview();
                return true;
            };
            rotationInput.Optional = true;
            rotationInput.ManualSelectionOnly = true;
            rotationInput.ForwardMouseInputTo = insertionPointInput;

            explodeInput = new ConstructAction.BooleanInput("Insert.Explode", "Insert.Explode.Values", explodeOnInsert);
            explodeInput.GetBooleanEvent += () => explodeOnInsert;
            explodeInput.SetBooleanEvent += value =>
            {
                explodeOnInsert = value;
                // The choice is also saved globally, for the next insert command.
                Settings.GlobalSettings.SetValue(ExplodeSetting, value);
            };
            explodeInput.Optional = true;
            explodeInput.ManualSelectionOnly = true;
            explodeInput.ForwardMouseInputTo = insertionPointInput;

            // This runs after blockInput and fileInput exist, so the mode's read-only and optional
            // states are applied to both.
            ApplySourceInputState();
            // In file mode with no file read yet there is no definition, so no preview is shown.
            ActiveObject = CreatePreviewReference();
            ShowActiveObject = ActiveObject != null;
            SetInput(new object[]
            {
                sourceInput, blockInput, fileInput, insertionPointInput,
                scaleXInput, scaleYInput, scaleZInput, rotationInput, explodeInput
            });
            base.OnSetAction();
        }

        private ConstructAction.DoubleInput CreateScaleInput(string resourceId, Func<double> getValue, Action<double> setValue)
        {
            ConstructAction.DoubleInput input = new ConstructAction.DoubleInput(resourceId, getValue());
            input.GetDoubleEvent += () => getValue();
            input.SetDoubleEvent += value =>
            {
                // A scale that is NaN, infinite, or zero within Precision.eps is rejected, and the
                // old value stays. Negative factors pass the check; for example 0 is refused and
                // -1 is accepted.
                if (double.IsNaN(value) || double.IsInfinity(value) || Math.Abs(value) <= Precision.eps)
                    return false;
                setValue(value);
                UpdatePreview();
                return true;
            };
            // Whatever value is offered for calculation, the current factor is returned.
            input.CalculateDoubleEvent += _ => getValue();
            input.Optional = true;
            input.ManualSelectionOnly = true;
            input.ForwardMouseInputTo = insertionPointInput;
            return input;
        }

        private void SetSourceMode(int value)
        {
            alignToCurve = false;
            sourceMode = value == SourceFile ? SourceFile : SourceBlock;
            lastSourceMode = sourceMode;
            ApplySourceInputState();
            UpdatePreview();
        }

        private void ApplySourceInputState()
        {
            bool blockMode = sourceMode == SourceBlock;
            if (blockInput != null)
            {
                // The input of the inactive source is made read-only and optional, so only the
                // active source must be filled in. With no definitions the block input stays
                // read-only even in block mode.
                blockInput.ReadOnly = !blockMode || blockDefinitions.Count == 0;
                blockInput.Optional = !blockMode || blockDefinitions.Count == 0;
            }
            if (fileInput != null)
            {
                fileInput.ReadOnly = blockMode;
                fileInput.Optional = blockMode;
            }
        }

        private void SetBlockIndex(int value)
        {
            alignToCurve = false;
            // The index is clamped into the list; with 5 definitions, 7 becomes 4 and -1 becomes
            // 0.
            blockIndex = blockDefinitions.Count == 0 ? 0 : Math.Max(0, Math.Min(value, blockDefinitions.Count - 1));
            UpdatePreview();
        }

        private void SetFileName(string value)
        {
            alignToCurve = false;
            fileName = value?.Trim();
            // The old definition is dropped before reading, so a failed or empty name leaves no
            // stale preview.
            fileDefinition = null;
            if (string.IsNullOrWhiteSpace(fileName))
            {
                UpdatePreview();
                return;
            }

            try
            {
                fileDefinition = BlockCommandOperations.CreateBlockDefinitionFromFile(Frame.Project, fileName);
                fileInput?.SetError(null);
            }
            catch (Exception exception)
            {
                // A read failure is shown on the file input, not thrown, and the preview ends up
                // empty.
                fileInput?.SetError(StringTable.GetFormattedString("Insert.Error.File", exception.Message));
            }
            UpdatePreview();
        }

        private Block ResolveDefinition()
        {
            if (sourceMode == SourceBlock)
            {
                if (blockDefinitions.Count == 0)
                    return null;
                // The index is clamped again, because an index taken from the constructor's
                // default is never checked by SetBlockIndex.
                return blockDefinitions[Math.Max(0, Math.Min(blockIndex, blockDefinitions.Count - 1))];
            }
            if (fileDefinition == null)
                return null;

            // A project definition with the file definition's name is preferred; for example, a
            // file defining "Door" inserts the project's existing "Door".
            Block projectDefinition = Frame.Project.FindBlockDefinition(fileDefinition.Name);
            return projectDefinition ?? fileDefinition;
        }

        private BlockRef CreatePreviewReference()
        {
            Block definition = ResolveDefinition();
            if (definition == null)
                return null;

            BlockRef reference = BlockCommandOperations.CreateBlockReference(
                definition, insertionPoint, scaleX, scaleY, scaleZ, rotation, insertionPlane);
            // Insertion attributes are applied to the preview only; OnDone copies them from the
            // preview into the final reference.
            BlockCommandOperations.ApplyInsertionAttributes(Frame.Project, reference);
            ApplyAlignment(reference);
            return reference;
        }

        private void ApplyAlignment(BlockRef reference)
        {
            if (!alignToCurve || reference == null)
                return;
            // Only the first alignment parameter of the reference is aligned.
            foreach (DynamicPlacementParameter parameter in reference.DynamicPlacementParameters)
            {
                if (!parameter.IsAlignment)
                    continue;
                reference.AlignDynamicBlock(parameter.Id, alignmentPoint, alignmentTangent, reverseAlignment);
                break;
            }
        }

        private static bool HasAlignment(BlockRef reference)
        {
            if (reference == null)
                return false;
            foreach (DynamicPlacementParameter parameter in reference.DynamicPlacementParameters)
            {
                if (parameter.IsAlignment)
                    return true;
            }
            return false;
        }

        public override void OnMouseMove(RalveLin.Substitutes.MouseEventArgs e, IView view)
        {
            placementMouse = e;
            placementView = view;
            try
            {
                base.OnMouseMove(e, view);
            }
            finally
            {
                // The view is cleared even when the base handler throws, so no later keyboard
                // entry uses a stale view.
                placementView = null;
            }
        }

        public override void OnMouseUp(RalveLin.Substitutes.MouseEventArgs e, IView view)
        {
            placementMouse = e;
            placementView = view;
            try
            {
                base.OnMouseUp(e, view);
            }
            finally
            {
                placementView = null;
            }
        }

        private void UpdatePreview()
        {
            // Setters can fire before the command is attached to a frame, and then no preview is
            // built.
            if (Frame == null)
                return;

            BlockRef preview;
            try
            {
                preview = CreatePreviewReference();
            }
            catch
            {
                // Any failure while building the preview just hides it, so that input changes are
                // never interrupted by an error.
                preview = null;
            }
            if (preview != null && ActiveObject != null)
                preview.CopyAttributes(ActiveObject);
            ActiveObject = preview;
            ShowActiveObject = preview != null;
        }

        public override void OnDone()
        {
            Block definition = ResolveDefinition();
            if (definition == null)
            {
                // Without a definition the error is shown on whichever source input is active, and
                // the command stays open.
                if (sourceMode == SourceFile)
                    fileInput.SetError(StringTable.GetString("Insert.Error.FileRequired"));
                else
                    blockInput.SetError(StringTable.GetString("Insert.Error.BlockRequired"));
                return;
            }

            try
            {
                // The lookup by name is repeated here; a definition the project already holds is
                // referenced instead of the resolved one, which is then not registered.
                Block projectDefinition = Frame.Project.FindBlockDefinition(definition.Name);
                Block referencedDefinition = projectDefinition ?? definition;
                BlockRef reference = BlockCommandOperations.CreateBlockReference(
                    referencedDefinition, insertionPoint, scaleX, scaleY, scaleZ, rotation, insertionPlane);
                if (reference == null)
                    return;
                ApplyAlignment(reference);
                if (ActiveObject != null)
                    reference.CopyAttributes(ActiveObject);

                // Prompting for attribute values is on by default; cancelling the dialog ends
                // OnDone without adding anything.
                if (Settings.GlobalSettings.GetBoolValue("BlockAttributes.PromptOnInsert", true))
                {
                    List<BlockAttributePromptValue> prompts = BlockAttributePromptOperations.CreatePromptValues(reference);
                    if (prompts.Count > 0)
                    {
                        if (!Frame.UIService.ShowBlockAttributeValuesDialog(referencedDefinition.Name, prompts))
                            return;
                        BlockAttributePromptOperations.ApplyPromptValues(reference, prompts);
                    }
                }

                // The target model is that of the view under the mouse, else of the active view,
                // else the project's active model.
                IView view = CurrentMouseView ?? Frame.ActiveView;
                Model model = view?.Model ?? Frame.Project.GetActiveModel();
                if (model == null)
                    return;

                var objects = explodeOnInsert ? reference.Decompose() : new GeoObjectList(reference);
                if (objects.Count == 0)
                {
                    insertionPointInput.SetError(StringTable.GetString("ImportDrawing.Error.Empty"));
                    return;
                }

                // Registering definitions and adding objects share one undo frame, so a single
                // undo removes the whole insertion.
                using (Frame.Project.Undo.UndoFrame)
                {
                    if (explodeOnInsert)
                    {
                        // Exploded parts may still contain nested block references, and their
                        // definitions are registered here. The exploded definition itself is not
                        // added in this branch.
                        BlockImportOperations.RegisterReferences(Frame.Project, objects);
                        DrawingImportOperations.UpdateAttributes(objects, Frame.Project);
                        foreach (IGeoObject item in objects)
                        {
                            if (item is BlockRef nested)
                                PartsListComponentData.InitializeBlockReferenceName(nested);
                        }
                    }
                    else if (projectDefinition == null)
                    {
                        BlockImportOperations.RegisterDefinition(Frame.Project, definition);
                    }
                    // the layers the file brought in stay in the project after an undo (see CreateBlockDefinitionFromFile), and so shown
                    Frame.Project.Undo.UpdateDerivedData(() => DrawingImportOperations.ShowNewLayers(Frame, knownLayers));

                    // Component numbering is prepared for the new objects before they are added to
                    // the model.
                    ComponentNumbering.PrepareInsertion(model, objects);
                    model.Add(objects);
                }

                // The preview is removed before the base completion runs.
                ActiveObject = null;
                ShowActiveObject = false;
                base.OnDone();
                // If control returns to object selection, the inserted objects become the
                // selection.
                if (Frame.ActiveAction is SelectObjectsAction selectObjectsAction)
                    selectObjectsAction.SetSelectedObjects(objects);
            }
            catch (Exception exception)
            {
                // Any failure while inserting is reported in a message box instead of leaving the
                // command.
                Frame.UIService.ShowMessageBox(StringTable.GetFormattedString(
                    "Insert.Error.Create", exception.Message),
                    StringTable.GetString("MenuId.Insert"), MessageBoxButtons.OK);
            }
        }
    }
}
