/*
 * Edits a dynamic block definition in a modal window with its own drawing canvas. Open decides
 * which definition to edit: the selected reference, one chosen by name, or a new one built from
 * the parent's selection. It wraps that definition in a DynamicBlockEditSession and shows the
 * form, and on Shown the form builds a CadFrame over the session's working project. Buttons go
 * through Bind, and every edit goes through Change, which wraps the session call in one undo step
 * and refills the item list. That list drives SelectItem, the orange overlay drawn by
 * PaintParameter and the visibility tools. Closing asks whether to save, and Dispose tears down
 * subscriptions once and writes the snap settings back.
 */
using RalveLin.Actions;
using RalveLin.GeoObject;
using RalveLin.UserInterface;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Resources;
using System.Windows.Forms;
using static RalveLin.GeoObject.SnapPointFinder;
using Action = System.Action;

namespace RalveLin.Forms;

/// <summary>
/// Also acts as an ICommandHandler, so the frame can ask it which commands it claims and whether
/// they are enabled.
/// </summary>
public sealed class DynamicBlockEditorForm : Form, ICommandHandler
{
    /// <summary>
    /// Every edit is made through the session, and its WorkingProject holds the undo steps and the
    /// modified flag that ConfirmClose reads.
    /// </summary>
    private readonly DynamicBlockEditSession session;
    /// <summary>
    /// The frame the editor was opened from. It supplies the initial snap mode, the face-action
    /// availability, toolbar images and the property panel width, and it receives the saved block
    /// as its selection.
    /// </summary>
    private readonly IFrame parentFrame;
    /// <summary>
    /// Null until Shown runs InitializeFrame, and set back to null in Dispose.
    /// </summary>
    private CadFrame? frame;
    /// <summary>
    /// Settings of the selected editable item, used by PaintParameter and the lookup hit test. It
    /// is null when the selected item is not editable or nothing is selected.
    /// </summary>
    private DynamicParameterSettings? overlayParameter;
    /// <summary>
    /// True while the item list or state list is being refilled, so SelectItem and SelectState
    /// ignore the change events this causes.
    /// </summary>
    private bool loading;
    /// <summary>
    /// Set once a save has applied. From then on ConfirmClose lets the form close without asking.
    /// </summary>
    private bool saved;
    /// <summary>
    /// Set by Dispose. Callbacks that arrive late check it and then change no status text or
    /// project.
    /// </summary>
    private bool released;
    /// <summary>
    /// True only while the Discard button's Close call runs.
    /// </summary>
    private bool discardRequested;
    /// <summary>
    /// Fills the format string from the string table with the session's unit symbol, and is shown
    /// in the window title.
    /// </summary>
    internal string DefinitionUnitCaption =>
        string.Format(StringTable.GetString("DynamicBlock.LengthUnitFormat"), session.DefinitionUnitSymbol);
    /// <summary>
    /// Shown when a lookup is selected and again after each lookup drag ends.
    /// </summary>
    private const string LookupDragHelp = "ルックアップのオレンジ色の四角を左ボタンでドラッグすると、表示位置を移動できます。Escで取り消します。";
    /// <summary>
    /// Restored after point picking ends and when the face-action message is cleared.
    /// </summary>
    private static string EditorIdleHelp => DialogText.Get("作図・修正後、「動作の設定」でパラメーターと動作を追加します。");
    /// <summary>
    /// The selection actions whose mouse filter currently includes FilterLookupMouse, kept so that
    /// each one can be unsubscribed later.
    /// </summary>
    private readonly HashSet<SelectObjectsAction> lookupSelections = new();
    /// <summary>
    /// Non-null only while a lookup marker is being dragged. While it is set, FilterLookupMouse
    /// starts no second drag.
    /// </summary>
    private EditorLookupPositionDrag? lookupPositionDrag;
    /// <summary>
    /// The position during a drag, drawn by PaintParameter in place of the stored First point.
    /// </summary>
    private GeoPoint? lookupPositionPreview;
    /// <summary>
    /// True while RefreshSnapControls sets the check boxes, so their CheckedChanged handlers do not
    /// write back.
    /// </summary>
    private bool updatingSnapping;
    /// <summary>
    /// Makes RestoreParentSnapping write the settings only when InitializeSnapping captured them,
    /// and only once.
    /// </summary>
    private bool snappingInitialized;
    private int previousSavedSnapMode;
    private bool previousObjectSnapTracking;

    /// <summary>
    /// With create set, a new definition is built from the parent's selection. Otherwise an
    /// existing definition is found from the reference, the selection or a name prompt. Argument,
    /// invalid-operation and not-supported errors become an information box, and other exceptions
    /// propagate to the caller.
    /// </summary>
    public static void Open(IFrame parent, bool create, BlockRef? reference = null)
    {
        try
        {
            // Null when no reference is passed. This leads to the selection or name lookup below.
            var current = reference?.ReferencedBlock;
            // A non-null DynamicBlockStatus refuses editing with that text as the message. It is
            // shown through the catch below.
            if (!create && reference?.DynamicBlockStatus != null) throw new InvalidOperationException(reference.DynamicBlockStatus);
            if (!create && current == null)
            {
                var selected = parent.SelectedObjects?.OfType<BlockRef>().ToArray();
                // With exactly one block reference selected, that reference is edited. Otherwise
                // the user chooses a definition by name.
                if (selected != null && selected.Length == 1) { reference = selected[0]; current = reference.ReferencedBlock; if (reference.DynamicBlockStatus != null) throw new InvalidOperationException(reference.DynamicBlockStatus); }
                else current = ChooseDefinition(parent);
                // Null when the user cancels the choice, so nothing opens.
                if (current == null) return;
            }
            // Only a new definition takes the parent's selected objects as its starting geometry.
            // Editing passes null.
            var selection = create ? parent.SelectedObjects : null;
            // A new definition passes null as the block, and the active view's model is handed
            // over when there is one.
            var editSession = new DynamicBlockEditSession(parent.Project, create ? null : current, selection, parent.ActiveView?.Model);
            // The main frame is captured here and restored in finally, so the parent frame is
            // current again however the modal editor ends.
            var previousFrame = FrameImpl.MainFrame;
            try
            {
                // The using block disposes the form when the dialog returns, so Dispose's teardown
                // runs before the main frame is restored.
                using var form = new DynamicBlockEditorForm(parent, editSession);
                // The owner is the form that holds the parent's canvas. When there is none, the
                // owner passed is null.
                form.ShowDialog(((parent.ActiveView?.Canvas) as Control)?.FindForm());
            }
            finally { FrameImpl.MainFrame = previousFrame; }
            // Redraws the parent so that a saved or changed block shows at once.
            parent.ActiveView?.InvalidateAll();
        }
        catch (Exception ex) when (ex is ArgumentException or InvalidOperationException or NotSupportedException)
        {
            MessageBox.Show(ex.Message, DialogText.Get("ブロック定義の編集"), MessageBoxButtons.OK, MessageBoxIcon.Information);
        }
    }

    private static Block? ChooseDefinition(IFrame parent)
    {
        // Names starting with "*" are left out of the list, and the rest are sorted by name.
        var definitions = parent.Project.SymbolList.OfType<Block>().Where(b => !b.Name.StartsWith("*")).OrderBy(b => b.Name).ToArray();
        // The exception is shown by the catch in Open, and no editor opens.
        if (definitions.Length == 0)
            throw new InvalidOperationException(DialogText.Get("編集するブロックがありません。「ダイナミックブロックを作成」を使ってください。"));
        var choice = EditorDialogs.Choose(DialogText.Get("ブロック定義を編集"), DialogText.Get("編集する定義"), definitions.Select(b => b.Name).ToArray());
        // Returns null when the choice is cancelled or matches no name.
        return definitions.FirstOrDefault(b => b.Name == choice);
    }

    /// <summary>
    /// Builds only the controls. The session and parentFrame fields stay null, so a working editor
    /// needs the other constructor.
    /// </summary>
    public DynamicBlockEditorForm()
    {
        InitializeComponent();
        // The setup panel follows the tab height but never shrinks below its minimum; past that
        // the tab scrolls.
        definitionTab.SizeChanged += (_, _) => setup.Height = Math.Max(setup.MinimumSize.Height, definitionTab.ClientSize.Height);
    }

    /// <summary>
    /// Wires every button through Bind and the form's lifecycle events. No frame exists yet, so
    /// handlers that use frame run only after Shown.
    /// </summary>
    public DynamicBlockEditorForm(IFrame parent, DynamicBlockEditSession session) : this()
    {
        parentFrame = parent; this.session = session;
        // The title combines the session name and the unit caption. An example is a name followed
        // by the unit caption in brackets.
        Text = DialogText.Get("ブロックエディター — ") + session.Name + " [" + DefinitionUnitCaption + "]";
        name.Text = session.Name;
        // Only a new definition can be renamed here. For an existing one a different name comes
        // from the Save As prompt.
        name.ReadOnly = !session.IsNew;
        // The base point is one point picked in plain point mode, not a rectangle.
        Bind(basePointButton, () => PickPoints(1, false, DialogText.Get("挿入基点をクリックしてください。"), p => SetBasePoint(p[0])));
        Bind(testButton, Test);
        Bind(saveButton, () => Save(false));
        Bind(saveAsButton, () => Save(true));
        // The flag is reset in finally so a cancelled discard does not turn a later normal close
        // into a discard prompt.
        Bind(discardButton, () => { discardRequested = true; try { Close(); } finally { discardRequested = false; } });
        Bind(closeEditorButton, Close);
        // Each drawing button switches to the first tab, which holds the property explorer. It
        // then runs the command as a repeatable command and gives the canvas focus so keys reach
        // it.
        Bind(selectButton, () => { tabs.SelectedIndex = 0; canvas.ExecuteRepeatableCommand("MenuId.Select"); canvas.Focus(); });
        Bind(lineButton, () => { tabs.SelectedIndex = 0; canvas.ExecuteRepeatableCommand("MenuId.Constr.Line.TwoPoints"); canvas.Focus(); });
        Bind(polylineButton, () => { tabs.SelectedIndex = 0; canvas.ExecuteRepeatableCommand("MenuId.Constr.Line.RPoint"); canvas.Focus(); });
        Bind(rectangleButton, () => { tabs.SelectedIndex = 0; canvas.ExecuteRepeatableCommand("MenuId.Constr.Rect.2DiagonalPoints"); canvas.Focus(); });
        Bind(circleButton, () => { tabs.SelectedIndex = 0; canvas.ExecuteRepeatableCommand("MenuId.Constr.Circle.CenterRadius"); canvas.Focus(); });
        Bind(arcButton, () => { tabs.SelectedIndex = 0; canvas.ExecuteRepeatableCommand("MenuId.Constr.Arc.3Points"); canvas.Focus(); });
        Bind(moveButton, () => { tabs.SelectedIndex = 0; canvas.ExecuteRepeatableCommand("MenuId.IxviTo.Modify.Move"); canvas.Focus(); });
        Bind(copyButton, () => { tabs.SelectedIndex = 0; canvas.ExecuteRepeatableCommand("MenuId.IxviTo.Modify.Copy"); canvas.Focus(); });
        Bind(deleteButton, () => { tabs.SelectedIndex = 0; canvas.ExecuteRepeatableCommand("MenuId.Object.Delete"); canvas.Focus(); });
        // All parameter buttons share the AddParameter flow and differ only in the kind they pass.
        Bind(distanceButton, () => AddParameter(DynamicParameterKind.Distance));
        Bind(rotationButton, () => AddParameter(DynamicParameterKind.Rotation));
        Bind(flipButton, () => AddParameter(DynamicParameterKind.Flip));
        Bind(visibilityButton, () => AddParameter(DynamicParameterKind.Visibility));
        Bind(xyButton, () => AddParameter(DynamicParameterKind.XY));
        Bind(polarButton, () => AddParameter(DynamicParameterKind.Polar));
        Bind(lookupButton, () => AddParameter(DynamicParameterKind.Lookup));
        Bind(baseParameterButton, () => AddParameter(DynamicParameterKind.BasePoint));
        Bind(alignmentButton, () => AddParameter(DynamicParameterKind.Alignment));
        Bind(pointButton, () => AddParameter(DynamicParameterKind.Point));
        // Undo and redo share one method, and the flag picks the direction.
        Bind(undoButton, () => Undo(false));
        Bind(redoButton, () => Undo(true));
        // Zooms to fit everything with a factor of 1.1, and needs the frame built on Shown.
        Bind(fitButton, () => frame!.ActiveView?.ZoomTotal(1.1));
        Bind(editButton, EditParameter);
        Bind(repositionButton, Reposition);
        Bind(addActionButton, () => SetAction(false));
        Bind(retargetButton, () => SetAction(true));
        Bind(removeItemButton, RemoveItem);
        Bind(lookupTableButton, EditLookup);
        Bind(addStateButton, () => PutState(true));
        Bind(registerStateButton, () => PutState(false));
        Bind(renameStateButton, RenameState);
        Bind(removeStateButton, RemoveState);
        Bind(defaultStateButton, DefaultState);
        Bind(stateParametersButton, EditStateParameters);
        // Both list handlers return early while loading is set.
        items.SelectedIndexChanged += (_, _) => SelectItem();
        states.SelectedIndexChanged += (_, _) => SelectState();
        // Position is set on Load, before the window first appears. The frame is built on Shown,
        // once the canvas exists on screen.
        Load += (_, _) => PositionNearParent();
        Shown += (_, _) => InitializeFrame();
        // Each activation re-reads the parent's command state, so the face-action buttons follow
        // any change made while the editor was in the background.
        Activated += (_, _) => UpdateFaceActionLicenseState();
        FormClosing += ConfirmClose;
    }

    /// <summary>
    /// Only argument, invalid-operation and not-supported errors are caught and shown, owned by the
    /// button's form. Other exceptions leave the Click handler unhandled.
    /// </summary>
    internal static void Bind(Button button, Action handler)
    {
        button.Click += (_, _) =>
        {
            try { handler(); }
            catch (Exception ex) when (ex is ArgumentException or InvalidOperationException or NotSupportedException)
            {
                MessageBox.Show(button.FindForm(), ex.Message, DialogText.Get("ブロックエディター"), MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
        };
    }

    /// <summary>
    /// Runs on Shown, so frame stays null until then. Handlers that use frame! rely on the form
    /// having been shown first.
    /// </summary>
    private void InitializeFrame()
    {
        // The frame joins the property explorer, the canvas and this form, which is passed as the
        // command handler host.
        frame = new CadFrame(properties, canvas, this);
        canvas.Frame = frame;
        // The frame works on the session's working project, so edits never touch the parent
        // drawing until saved.
        frame.Project = session.WorkingProject;
        // Must follow the frame assignment, since it reads and sets frame.SnapMode.
        InitializeSnapping();
        // Needs frame.ActiveView and runs after the frame is set up. It also adds the 3D toolbar
        // row, which moves the split and status rows.
        Initialize3DTools();
        // Runs after the frame exists, so the explorer already has its pages when some are hidden.
        HideNonEditingPropertyPages(properties);
        MatchParentPropertyWidth();
        // Subscribes to action start and end before the first SetAction below. That lets the
        // started event attach the initial selection action to the lookup mouse filter.
        InitializeLookupDragging();
        frame.ActionTerminatedEvent += action =>
        {
            // Resets the hint only after point picking, and not after teardown.
            if (action is EditorPointAction && !released) status.Text = EditorIdleHelp;
        };
        // The editor starts in object selection, which is also the action that lookup marker drags
        // hook into.
        frame.SetAction(new SelectObjectsAction(frame));
        // PaintParameter draws on the active aspect of the view. Dispose removes the handler
        // again.
        frame.ActiveView?.SetPaintHandler(PaintBuffer.DrawingAspect.Active, PaintParameter);
        frame.ActiveView?.ZoomTotal(1.15);
        // The first fill selects the first item, or nothing when the list is empty.
        RefreshItems();
        // Existing definitions open on the definition tab, and new ones on the drawing tab.
        if (!session.IsNew) tabs.SelectedIndex = 1;
        canvas.Focus();
    }

    /// <summary>
    /// Hides the project, global and view pages and shows the action page. The property panel then
    /// offers only what concerns the objects and the running command.
    /// </summary>
    internal static void HideNonEditingPropertyPages(PropertiesExplorer properties)
    {
        foreach (var pageName in new[] { "Project", "Global", "View" })
            properties.HidePropertyPage(pageName);
        properties.ShowPropertyPage("Action");
    }

    /// <summary>
    /// The default branch covers Visibility and any kind not listed.
    /// </summary>
    private static string ParameterLabel(DynamicParameterKind kind) => kind switch
    {
        DynamicParameterKind.Distance => DialogText.Get("距離"),
        DynamicParameterKind.Rotation => DialogText.Get("回転"),
        DynamicParameterKind.Flip => DialogText.Get("反転"),
        DynamicParameterKind.XY => "XY",
        DynamicParameterKind.Polar => DialogText.Get("極方向"),
        DynamicParameterKind.Lookup => DialogText.Get("ルックアップ"),
        DynamicParameterKind.BasePoint => DialogText.Get("基点"),
        DynamicParameterKind.Alignment => DialogText.Get("位置合わせ"),
        DynamicParameterKind.Point => DialogText.Get("位置"),
        _ => DialogText.Get("可視性")
    };
    /// <summary>
    /// When a base point parameter exists, both of its points move to the new spot. Otherwise the
    /// session's plain base point is set. Either way it is one undo step through Change.
    /// </summary>
    private void SetBasePoint(GeoPoint point)
    {
        // Looked up before Change, so the branch is decided from the items as they were before the
        // edit.
        var existing = session.Items.FirstOrDefault(i => i.Kind == "BlockBasePointParameter");
        Change(() =>
        {
            if (existing == null) session.BasePoint = point;
            else
            {
                var parameter = session.GetParameter(existing.Id);
                parameter.First = parameter.Second = point;
                session.PutParameter(parameter);
            }
        });
        status.Text = DialogText.Get("基点: ") + point;
    }
    /// <summary>
    /// Null when nothing is selected or the entry is not a DynamicDefinitionItem.
    /// </summary>
    private DynamicDefinitionItem? Selected => items.SelectedItem as DynamicDefinitionItem;
    /// <summary>
    /// Example: RefreshItems(7) selects the item with id 7. RefreshItems() keeps the current item,
    /// falls back to the first when that id is gone, and selects nothing when the list is empty.
    /// </summary>
    private void RefreshItems(int selected = 0)
    {
        // An explicit id wins. 0 means keep the current selection, falling back to the first item
        // when that id is gone.
        var id = selected != 0 ? selected : Selected?.Id ?? 0;
        // The loading flag stops SelectItem from firing for every list change. It is then called
        // once with the final selection.
        loading = true; items.Items.Clear();
        foreach (var item in session.Items) items.Items.Add(item);
        items.SelectedItem = items.Items.Cast<DynamicDefinitionItem>().FirstOrDefault(i => i.Id == id) ?? items.Items.Cast<DynamicDefinitionItem>().FirstOrDefault();
        loading = false; SelectItem(); frame?.ActiveView?.InvalidateAll();
    }
    /// <summary>
    /// Recomputes everything that depends on the selected item: the overlay, the visibility tools
    /// and state list, the canvas selection, the status hint and the face-action button states.
    /// </summary>
    private void SelectItem()
    {
        if (loading) return;
        // Any lookup drag in progress is cancelled before the overlay switches to another item.
        lookupPositionDrag?.OnEscape();
        // The state tools are enabled only for a visibility parameter, and the overlay is cleared
        // until an editable item sets it again.
        overlayParameter = null; visibilityTools.Enabled = Selected?.Kind == "BlockVisibilityParameter";
        loading = true; states.Items.Clear();
        // States are filled only for a visibility parameter, and the first state is selected when
        // there is one.
        if (visibilityTools.Enabled) { states.Items.AddRange(session.VisibilityStates(Selected!.Id)); if (states.Items.Count > 0) states.SelectedIndex = 0; }
        loading = false;
        // Only editable items get an overlay. For other items nothing is drawn and lookup dragging
        // stays off.
        if (Selected?.Editable == true) overlayParameter = session.GetParameter(Selected.Id);
        // Selecting an action highlights the geometry it drives.
        if (Selected?.Kind.EndsWith("Action") == true) frame!.SelectedObjects = session.GetActionSelection(Selected.Id);
        else if (visibilityTools.Enabled) SelectState();
        if (overlayParameter?.Kind == DynamicParameterKind.Lookup) status.Text = LookupDragHelp;
        // Button availability depends on the selected item, so it is checked again after every
        // selection change.
        UpdateFaceActionLicenseState();
        frame?.ActiveView?.InvalidateAll();
    }
    private void SelectState()
    {
        // Ignores events during refill and when no visibility parameter or state is selected.
        if (loading || Selected?.Kind != "BlockVisibilityParameter" || states.SelectedItem == null) return;
        // The canvas selection becomes the objects registered for the chosen state, ready to be
        // changed and registered again.
        frame!.SelectedObjects = session.GetVisibilitySelection(Selected.Id, states.Text);
        status.Text = DialogText.Get("「選択を状態に登録」で「") + states.Text + DialogText.Get("」の図形を登録し、「パラメーターの表示」でグリップを設定します。編集画面では全図形を表示します。");
    }
    /// <summary>
    /// The selected argument is passed on to RefreshItems, where 0 keeps the current selection. If
    /// the action throws, the undo frame still closes but the list is not refreshed, and the
    /// exception reaches the caller.
    /// </summary>
    private void Change(Action action, int selected = 0)
    {
        // The undo frame turns everything done by the action into one undo step. The list is
        // refreshed afterwards to match.
        using (session.WorkingProject.Undo.UndoFrame)
            action();
        RefreshItems(selected);
    }
    /// <summary>
    /// Picks points, builds settings on the current drawing plane, lets the user edit them, stores
    /// them and selects the new item. A new lookup goes straight on to its table.
    /// </summary>
    private void AddParameter(DynamicParameterKind kind)
    {
        // One-click kinds take a single point and use it for both First and Second.
        var oneClick = kind is DynamicParameterKind.Visibility or DynamicParameterKind.Lookup or DynamicParameterKind.BasePoint or DynamicParameterKind.Point;
        PickPoints(oneClick ? 1 : 2, false, oneClick ? DialogText.Get("選択用グリップの位置をクリックしてください。") : DialogText.Get("基準点、次に終点をクリックしてください。Escで取り消します。"), points =>
        {
            // The drawing plane is read when the points arrive. Its normal and X direction are
            // stored, so the parameter keeps the orientation it was drawn in.
            var drawingPlane = frame!.ActiveView!.Projection.DrawingPlane;
            var settings = new DynamicParameterSettings { Kind = kind, Label = ParameterLabel(kind), First = points[0], Second = points.Length == 1 ? points[0] : points[1], PlaneNormal = drawingPlane.Normal, PlaneXAxis = drawingPlane.DirectionX };
            // A cancelled dialog leaves the session unchanged, with no undo step added.
            if (!EditorDialogs.Parameter(this, settings)) return;
            // The new id is captured through the closure so the list can select it.
            var id = 0; Change(() => id = session.PutParameter(settings));
            // Change has already refreshed with the old selection. This second refresh moves the
            // selection to the new id and shows the definition tab.
            RefreshItems(id); tabs.SelectedIndex = 1;
            if (kind == DynamicParameterKind.Lookup)
                EditLookup();
        });
    }
    /// <summary>
    /// Dispatches by the selected kind in this order: a lookup action opens its table, a face
    /// action opens the face form, and any other action opens its settings with its parameter's
    /// kind and options. Last comes an editable parameter. Anything else throws.
    /// </summary>
    private void EditParameter()
    {
        if (Selected?.Kind == "BlockLookupAction")
        {
            EditLookup();
            return;
        }
        if (Selected?.Kind.EndsWith("Action") == true)
        {
            if (DynamicBlockEditSession.IsFaceAction(Selected.Kind))
            {
                EditFaceAction();
                return;
            }
            var action = session.GetActionSettings(Selected.Id);
            var id = Selected.Id;
            // The action's own parameter supplies the kind and option list that the settings
            // dialog offers.
            var parameter = session.GetParameter(session.GetActionParameter(id));
            // The action id is passed to Change, so the edited action stays selected afterwards.
            if (EditorDialogs.ActionSettings(this, action, Selected.Kind, parameter.Kind, session.ActionParameterOptions(parameter.Id))) Change(() => session.PutActionSettings(id, action), id);
            return;
        }
        if (Selected?.Editable != true) throw new ArgumentException(DialogText.Get("設定を編集するパラメーターまたは動作を選択してください。"));
        var settings = session.GetParameter(Selected.Id);
        if (EditorDialogs.Parameter(this, settings)) Change(() => session.PutParameter(settings), settings.Id);
    }
    /// <summary>
    /// Keeps every setting except the two points, which are picked again. The parameter stays
    /// selected after the change.
    /// </summary>
    private void Reposition()
    {
        if (Selected?.Editable != true) throw new ArgumentException(DialogText.Get("位置を変えるパラメーターを選択してください。"));
        var settings = session.GetParameter(Selected.Id);
        // Uses the same one-click rule as AddParameter. For one point, Last() equals points[0], so
        // both ends coincide.
        var count = settings.Kind is DynamicParameterKind.Visibility or DynamicParameterKind.Lookup or DynamicParameterKind.BasePoint or DynamicParameterKind.Point ? 1 : 2;
        PickPoints(count, false, DialogText.Get("新しい基準点と終点を指定してください。"), points => { settings.First = points[0]; settings.Second = points.Last(); Change(() => session.PutParameter(settings), settings.Id); });
    }
    /// <summary>
    /// Adds an action to a parameter, or with replace set picks new targets for the selected
    /// action. Visibility, lookup, base point and alignment parameters are routed elsewhere or
    /// refused.
    /// </summary>
    private void SetAction(bool replace)
    {
        if (Selected == null) throw new ArgumentException(DialogText.Get("パラメーターまたは変更する動作を選択してください。"));
        // Replacing a face action needs the license before anything else happens.
        if (replace && DynamicBlockEditSession.IsFaceAction(Selected.Kind) && !EnsureFaceActionLicense()) return;
        var replaceId = replace ? Selected.Id : 0;
        // A selected action resolves to the parameter it belongs to. A selected parameter is used
        // directly.
        var parameterId = Selected.Kind.EndsWith("Action") ? session.GetActionParameter(Selected.Id) : Selected.Id;
        // Replacing needs an action selected; a bare parameter is refused.
        if (replace && !Selected.Kind.EndsWith("Action")) throw new ArgumentException(DialogText.Get("変更する動作を一覧から選択してください。"));
        var parameter = session.GetParameter(parameterId);
        if (parameter.Kind == DynamicParameterKind.Visibility) throw new ArgumentException(DialogText.Get("可視性は下の「状態を追加」「選択を状態に登録」を使います。"));
        if (parameter.Kind == DynamicParameterKind.Lookup) { EditLookup(); return; }
        if (parameter.Kind is DynamicParameterKind.BasePoint or DynamicParameterKind.Alignment)
            throw new ArgumentException(DialogText.Get("基点と位置合わせは動作の追加が不要です。保存・動作テスト後にグリップでブロック全体を操作します。"));
        // The current selection is snapped before any dialog, so it seeds target picking.
        var initial = frame!.SelectedObjects?.Clone() ?? new GeoObjectList();
        // Single throws an invalid-operation error when the id is missing or repeated, and Bind
        // shows it as a message.
        var parameterKind = session.Items.Single(i => i.Id == parameterId).Kind;
        var kinds = DynamicBlockEditSession.AllowedActions(parameterKind);
        // When adding and no solid exists, face actions are hidden. When replacing, the list stays
        // whole so the current kind can still be found.
        if (!replace && !session.Geometry.OfType<Solid>().Any())
            kinds = kinds.Where(k => !DynamicBlockEditSession.IsFaceAction(DynamicBlockEditSession.ActionKindName(k))).ToArray();
        // Replacing keeps the action's kind. The choice is its own label, so only the targets are
        // picked again.
        var choice = replace ? DynamicBlockEditSession.KindLabel(Selected.Kind)
            : EditorDialogs.Choose(DialogText.Get("動作を設定"), "「" + parameter.Label + DialogText.Get("」で行う動作"), kinds.Select(KindLabel).ToArray(),
                label => !DynamicBlockEditSession.IsFaceAction(DynamicBlockEditSession.ActionKindName(kinds.First(k => KindLabel(k) == label))) || CanEditFaceActions,
                DialogText.Get("3D面動作の作成・編集はSTD・PROで使用できます。"));
        if (choice == null) return;
        // Maps the chosen label back to its kind. When two kinds share a label, the first one in
        // the list is used.
        var kind = kinds.First(k => KindLabel(k) == choice);
        // Face actions pick solid faces through their own flow instead of objects.
        if (DynamicBlockEditSession.IsFaceAction(DynamicBlockEditSession.ActionKindName(kind)))
        {
            BeginFaceAction(parameterId, kind, replaceId);
            return;
        }
        // Replacing passes null so the existing settings are kept. SelectTargets then reads them
        // through GetActionSettings(replaceId).
        var actionSettings = replace ? null : new DynamicActionSettings();
        // A new action's settings are edited first. Cancelling here stops before any picking
        // starts.
        if (!replace && !EditorDialogs.ActionSettings(this, actionSettings!, DynamicBlockEditSession.ActionKindName(kind), parameter.Kind,
                session.ActionParameterOptions(parameterId)))
            return;
        BeginActionSelection(parameterId, kind, replaceId, actionSettings, initial);
    }
    /// <summary>
    /// Stretch kinds first take two corners of the stretch rectangle and then pick targets. Every
    /// other kind goes straight to target selection with no rectangle.
    /// </summary>
    private void BeginActionSelection(int parameterId, DynamicActionKind kind, int replaceId, DynamicActionSettings? actionSettings, GeoObjectList initial)
    {
        if (kind is DynamicActionKind.Stretch or DynamicActionKind.PolarStretch)
        {
            PickPoints(2, true, DialogText.Get("伸縮範囲の対角2点をクリックしてください。その後、動かす図形を選択します。Escで取り消します。"),
                p => SelectTargets(new BoundingRect(new[] { new GeoPoint2D(p[0].x, p[0].y), new GeoPoint2D(p[1].x, p[1].y) })));
            return;
        }
        SelectTargets(null);

        // Runs the selection action that collects the objects to move. Confirming stores the
        // action, and an error keeps the selection open.
        void SelectTargets(BoundingRect? rectangle)
        {
            // Null actionSettings means replacing, so the stored settings of the action being
            // replaced are read.
            var settings = actionSettings ?? session.GetActionSettings(replaceId);
            // Tells the selection action that parameters or the base point are also targets.
            var includesParameters = settings.IncludeBasePoint || settings.ParameterTargets?.Length > 0;
            var action = new EditorTargetSelectionAction(initial, rectangle, includesParameters, selected =>
            {
                int id;
                try
                {
                    // Reset on each confirm attempt, so a failed attempt leaves no stale id
                    // behind.
                    id = 0;
                    // Returning false keeps the selection action running so the user can pick
                    // again after the error.
                    Change(() => id = session.AddAction(parameterId, kind, selected.Cast<IGeoObject>(), rectangle, replaceId, actionSettings), parameterId);
                    // Change refreshed around the parameter, and this refresh selects the new or
                    // replaced action.
                    RefreshItems(id); status.Text = DialogText.Get("動作を設定しました。「動作テスト」で動きを確認できます。"); return true;
                }
                catch (Exception ex) when (ex is ArgumentException or InvalidOperationException)
                {
                    status.Text = ex.Message + DialogText.Get(" 対象を選び直し、Enterで確定してください。Escで取り消します。");
                    return false;
                }
            }, count => status.Text = DialogText.Get("動かす図形をクリック／囲みで選択してください（") + count + DialogText.Get("個）。Enterまたは右クリックで確定、Escで取消。Shiftで除外。"),
               accepted => { if (!accepted && !released) status.Text = DialogText.Get("動作の設定を取り消しました。"); });
            frame!.SetAction(action);
            canvas.Focus();
        }
    }
    /// <summary>
    /// Turns a kind into its type name and then into its display label. The same mapping is used to
    /// list the kinds and to find the chosen one again.
    /// </summary>
    internal static string KindLabel(DynamicActionKind k) => DynamicBlockEditSession.KindLabel(DynamicBlockEditSession.ActionKindName(k));
    private void EditLookup()
    {
        // Accepts either the lookup parameter or its action, and resolves the parameter id from
        // it.
        if (Selected == null || Selected.Kind is not ("BlockLookupParameter" or "BlockLookupAction"))
            throw new ArgumentException(DialogText.Get("ルックアップを一覧から選択してください。"));
        var parameterId = Selected.Kind == "BlockLookupParameter" ? Selected.Id : session.GetActionParameter(Selected.Id);
        var settings = session.GetLookup(parameterId);
        // Storing is handed to the dialog as a callback. The session changes, as one undo step,
        // only when the dialog calls it.
        EditorDialogs.Lookup(this, settings, session.LookupInputs, () => Change(() => session.PutLookup(settings), parameterId));
    }
    /// <summary>
    /// Removes the selected item after confirmation, checking face-action availability when a face
    /// action would be removed. With nothing selected it returns silently.
    /// </summary>
    private void RemoveItem()
    {
        if (Selected == null) return;
        var removesFaceAction = RemovesFaceAction(Selected);
        // The license is checked before and again after confirmation, because it can change while
        // the message box is open.
        if (removesFaceAction && !EnsureFaceActionLicense()) return;
        var id = Selected.Id;
        if (MessageBox.Show(this, "選択した設定を削除します。パラメーターに直接つながる動作も削除します。", "設定を削除", MessageBoxButtons.OKCancel) == DialogResult.OK
            && (!removesFaceAction || EnsureFaceActionLicense()))
            Change(() => session.RemoveItem(id));
    }
    /// <summary>
    /// With add set, a named state is created from the current selection. Otherwise the current
    /// selection is registered again under the selected state's name. The id is 0 when nothing is
    /// selected.
    /// </summary>
    private void PutState(bool add)
    {
        var id = Selected?.Id ?? 0;
        // When registering with no state selected, oldName is null and the method returns below
        // without changes.
        var oldName = add ? null : states.SelectedItem as string;
        // The default name numbers states from the current count, for example a third state when
        // two exist.
        var state = add ? EditorDialogs.Text(this, DialogText.Get("可視状態を追加"), DialogText.Get("状態名"), DialogText.Get("状態") + (states.Items.Count + 1)) : oldName;
        if (state == null) return;
        // Duplicate names are refused only when adding. Registering reuses the selected state's
        // name.
        if (add && session.VisibilityStates(id).Contains(state)) throw new ArgumentException(DialogText.Get("同じ状態名が既にあります。"));
        // The canvas selection at this moment becomes the whole object set of the state.
        var selected = frame!.SelectedObjects.Cast<IGeoObject>().ToArray();
        Change(() => session.SetVisibilityState(id, state, selected), id);
        // The refresh refilled the state list and selected its first entry, so the edited state is
        // selected again.
        states.SelectedItem = state;
    }
    /// <summary>
    /// The new name is stored together with the objects already registered under the old name, and
    /// the old name is passed as the final argument.
    /// </summary>
    private void RenameState()
    {
        if (states.SelectedItem == null) return;
        // The state list has entries only while a visibility parameter is selected, which
        // Selected! relies on.
        var id = Selected!.Id; var old = states.Text; var next = EditorDialogs.Text(this, DialogText.Get("可視状態の名前"), DialogText.Get("状態名"), old);
        if (next == null) return;
        var selection = session.GetVisibilitySelection(id, old);
        Change(() => session.SetVisibilityState(id, next, selection.Cast<IGeoObject>(), old), id);
        states.SelectedItem = next;
    }
    /// <summary>
    /// Opens the grip parameter dialog for the selected state and stores the chosen parameter ids
    /// for it.
    /// </summary>
    private void EditStateParameters()
    {
        if (Selected?.Kind != "BlockVisibilityParameter" || states.SelectedItem == null) return;
        var id = Selected.Id;
        var state = states.Text;
        // The selection is copied because refreshing after the change reselects the state's
        // objects. It is put back afterwards.
        var currentSelection = new GeoObjectList(frame!.SelectedObjects.Cast<IGeoObject>().ToArray());
        using var dialog = new DynamicVisibilityParametersForm(session, id, state);
        // A cancelled dialog leaves the session and the selection as they were.
        if (dialog.ShowDialog(this) != DialogResult.OK) return;
        Change(() => session.SetVisibilityGripParameters(id, state, dialog.VisibleParameterIds), id);
        states.SelectedItem = state;
        frame.SelectedObjects = currentSelection;
        status.Text = "「" + state + DialogText.Get("」で表示するパラメーターのグリップを設定しました。「テスト」で確認できます。");
    }
    /// <summary>
    /// Removes the selected state in one undo step, keeping the visibility parameter selected.
    /// Nothing happens when no state is selected.
    /// </summary>
    private void RemoveState() { if (states.SelectedItem != null) { var id = Selected!.Id; var state = states.Text; Change(() => session.RemoveVisibilityState(id, state), id); } }
    /// <summary>
    /// Marks the selected state as the initial one and reports it in the status line.
    /// </summary>
    private void DefaultState()
    {
        if (states.SelectedItem != null)
        {
            var id = Selected!.Id;
            var state = states.Text;
            Change(() => session.SetDefaultVisibility(id, state), id);
            status.Text = DialogText.Get("初期状態を「") + state + DialogText.Get("」にしました。");
        }
    }
    /// <summary>
    /// Steps the working project's undo history back or forward by one step, then refreshes the
    /// list, keeping the selected item when its id still exists.
    /// </summary>
    private void Undo(bool redo)
    {
        // Ending the active action first keeps undo from acting under a running command.
        frame!.OnCommand("MenuId.Select");
        if (redo) session.WorkingProject.Undo.RedoLastStep(); else session.WorkingProject.Undo.UndoLastStep();
        RefreshItems();
    }
    /// <summary>
    /// Collects count points, in rectangle mode when asked, and then runs done on the message loop.
    /// Argument and invalid-operation errors from done are shown in a message box.
    /// </summary>
    private void PickPoints(int count, bool rectangle, string instruction, Action<GeoPoint[]> done)
    {
        var action = new EditorPointAction(count, rectangle, points =>
        {
            // The point callback can arrive after the editor was torn down. BeginInvoke defers the
            // work until the action has finished, and the state is checked again when it runs.
            if (released || IsDisposed || Disposing) return;
            BeginInvoke(new Action(() =>
            {
                if (released || IsDisposed || Disposing) return;
                try { done(points); } catch (Exception ex) when (ex is ArgumentException or InvalidOperationException) { MessageBox.Show(this, ex.Message, DialogText.Get("ブロックエディター")); }
                // Repaints after done so the overlay and any changed geometry show.
                frame!.ActiveView?.InvalidateAll();
            }));
        });
        // The instruction replaces the status text until the action ends.
        frame!.SetAction(action); status.Text = instruction; canvas.Focus();
    }
    /// <summary>
    /// Draws the selected parameter as an orange cross at its first point, adds a square for a
    /// lookup, and draws a line to the second point for two-point kinds.
    /// </summary>
    private void PaintParameter(Rectangle extent, IView view, IPaintTo3D paint)
    {
        if (overlayParameter == null) return;
        paint.SetColor(Color.Orange, 0);
        // During a lookup drag the preview point replaces the stored position.
        var first = lookupPositionPreview ?? overlayParameter.First;
        // The marker is 6 device pixels converted to world units. Example: at 2 pixels per unit,
        // size is 3.
        var size = 6 / view.Projection.WorldToDeviceFactor;
        // The cross arms run along the world X and Y axes, size units each way from the point.
        paint.Polyline(first - size * GeoVector.XAxis, first + size * GeoVector.XAxis);
        paint.Polyline(first - size * GeoVector.YAxis, first + size * GeoVector.YAxis);
        // The square's corners are at plus and minus size on both axes. The first corner is
        // repeated, so five points close the outline.
        if (overlayParameter.Kind == DynamicParameterKind.Lookup)
            paint.Polyline(first + size * new GeoVector(-1, -1, 0), first + size * new GeoVector(1, -1, 0),
                first + size * new GeoVector(1, 1, 0), first + size * new GeoVector(-1, 1, 0), first + size * new GeoVector(-1, -1, 0));
        // A line to Second is drawn only for two-point kinds.
        if (overlayParameter.Kind is not DynamicParameterKind.Visibility and not DynamicParameterKind.Lookup and not DynamicParameterKind.BasePoint and not DynamicParameterKind.Point) paint.Polyline(first, overlayParameter.Second);
    }
    /// <summary>
    /// Builds a definition from the current session state and opens it in the test window without
    /// saving anything.
    /// </summary>
    private void Test()
    {
        // Copies the typed name into the session before building, so the test shows the current
        // name.
        frame!.OnCommand("MenuId.Select"); session.Name = name.Text;
        var definition = session.BuildDefinition();
        // The test dialog may switch the main frame. It is restored in finally so the editor keeps
        // working after the test closes.
        var previousFrame = FrameImpl.MainFrame;
        try { using var dialog = new DynamicBlockTestForm(definition); dialog.ShowDialog(this); }
        finally { FrameImpl.MainFrame = previousFrame; }
        canvas.Focus();
    }
    /// <summary>
    /// Discarding closes only on Yes. Otherwise Yes saves and closes only on success, No closes
    /// without saving, and Cancel keeps editing.
    /// </summary>
    private void ConfirmClose(object? sender, FormClosingEventArgs e)
    {
        // A saved editor, or an existing definition with no changes and the same name, closes
        // without asking. A new definition always asks until it has been saved.
        if (saved || (!session.IsNew && !session.WorkingProject.IsModified && name.Text == session.Name)) return;
        // Closing is cancelled by default. Only an explicit Yes or No answer below lets it
        // proceed.
        e.Cancel = true;
        // Set only while the Discard button's Close() call is running, so only that path asks the
        // discard question.
        if (discardRequested)
        {
            // The default button is No, so pressing Enter keeps the editor open.
            e.Cancel = MessageBox.Show(this, "編集内容を破棄して閉じますか？", "ブロックエディター", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) != DialogResult.Yes;
            return;
        }
        // The default button is Cancel, so pressing Enter keeps the editor open.
        var answer = MessageBox.Show(this, DialogText.Get("編集内容を保存して閉じますか？\n\nはい：保存して閉じる\nいいえ：保存せず閉じる\nキャンセル：編集を続ける"), DialogText.Get("ブロックエディター"), MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button3);
        if (answer == DialogResult.No) { e.Cancel = false; return; }
        if (answer != DialogResult.Yes) return;
        // closeAfterSave is false because this already runs inside FormClosing; calling Close
        // again from here would re-enter closing. Closing goes ahead only if the save actually
        // succeeded.
        Save(false, false);
        e.Cancel = !saved;
    }
    /// <summary>
    /// Saves the session under its name, or with saveAs set under a prompted name. Before saving it
    /// shows placement values that would reset. On success it selects the block in the parent and
    /// can close. Any exception is traced and reported.
    /// </summary>
    private void Save(bool saveAs, bool closeAfterSave = true)
    {
        try
        {
            // Ends any running canvas action before saving so half-finished input does not leak
            // into the definition.
            frame!.OnCommand("MenuId.Select");
            // The name box is copied into the session first so both save paths use what the user
            // typed.
            session.Name = name.Text;
            // Save As proposes the current name with "_2" appended. A cancelled prompt returns
            // null and aborts the save.
            var saveName = saveAs ? EditorDialogs.Text(this, DialogText.Get("別名で保存"), DialogText.Get("新しいブロック名"), session.Name + "_2") : session.Name;
            if (saveName == null) return;
            // The plan carries the warnings and the Apply step, so the user can refuse before
            // anything is written.
            var plan = session.PrepareSave(saveName, saveAs);
            // Lists at most 15 warnings. Example: 20 warnings show 15 lines plus a line counting
            // the other 5.
            if (plan.Warnings.Count > 0 && MessageBox.Show(this, "定義の変更により、次の値は初期値に戻ります。\n\n" + string.Join("\n", plan.Warnings.Take(15)) + (plan.Warnings.Count > 15 ? "\nほか " + (plan.Warnings.Count - 15) + " 件" : "") + "\n\n保存しますか？", "配置の値の変更", MessageBoxButtons.OKCancel, MessageBoxIcon.Information) != DialogResult.OK)
                return;
            // When Apply returns null, the parent's selection is left unchanged.
            var block = plan.Apply();
            // Set before the selection and Close calls. If those throw, the catch reports that the
            // block is already saved instead of asking the user to save again.
            saved = true;
            if (block != null) parentFrame.SelectedObjects = new GeoObjectList(block);
            if (closeAfterSave) Close();
        }
        catch (Exception ex)
        {
            // The full exception, including its stack, goes to the trace output, while the box
            // shows only the message.
            System.Diagnostics.Trace.WriteLine("[Block editor save] " + ex);
            var message = saved
                ? DialogText.Get("ブロックの保存後、画面の更新中にエラーが発生しました。")
                : DialogText.Get("ブロックを保存できませんでした。編集内容はこの画面に残っています。\n設定やブロック名を確認して、もう一度保存してください。");
            status.Text = saved ? DialogText.Get("ブロックは保存済みです。") : DialogText.Get("保存できませんでした。編集を続けて再保存できます。");
            MessageBox.Show(this, message + "\n\n" + ex.Message,
                DialogText.Get("ブロックエディター"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
        }
    }
    /// <summary>
    /// F11 is handled at form level. Undo, redo and Escape are handled only with the canvas
    /// focused. Every other key goes to the base handling.
    /// </summary>
    protected override bool ProcessCmdKey(ref Message msg, Keys keyData)
    {
        // F11 toggles tracking whatever has focus, once the frame exists.
        if (frame != null && keyData == Keys.F11)
        {
            snapTrackingCheck.Checked = !snapTrackingCheck.Checked;
            return true;
        }
        // Undo, redo and Escape are taken only when the canvas has focus, so text boxes keep their
        // own handling.
        if (frame != null && canvas.ContainsFocus)
        {
            if (keyData == (Keys.Control | Keys.Z)) { Undo(false); return true; }
            if (keyData == (Keys.Control | Keys.Y)) { Undo(true); return true; }
            // The running action gets its escape first, and the select command then ends whatever
            // remains.
            if (keyData == Keys.Escape) { frame.ActiveAction?.OnEscape(); frame.OnCommand("MenuId.Select"); return true; }
        }
        return base.ProcessCmdKey(ref msg, keyData);
    }
    /// <summary>
    /// Claims file and DynamicBlock commands. OnUpdateCommand then reports them handled and
    /// disabled inside the editor.
    /// </summary>
    public bool OnCommand(string id) => id.StartsWith("MenuId.File.") || id.StartsWith("DynamicBlock.");
    /// <summary>
    /// Any other id returns false and leaves the state untouched for other handlers.
    /// </summary>
    public bool OnUpdateCommand(string id, CommandState state) { if (!OnCommand(id)) return false; state.Enabled = false; return true; }
    /// <summary>
    /// Selection notifications are not used.
    /// </summary>
    public void OnSelected(MenuWithHandler selected, bool selectedState) { }
    /// <summary>
    /// Also compared by value in UpdateFaceActionLicenseState, to tell whether the status line
    /// currently shows this message.
    /// </summary>
    private static string FaceActionLicenseMessage => DialogText.Get("3D面動作の作成・編集はSTD・PROで使用できます。Freeでも完成済みブロックの寸法・ルックアップは変更できます。");
    /// <summary>
    /// Asks the parent frame's command handler to update the face-action command and returns the
    /// Enabled value that results. A fresh CommandState is used on each read.
    /// </summary>
    private bool CanEditFaceActions
    {
        get
        {
            var state = new CommandState();
            (parentFrame as ICommandHandler)?.OnUpdateCommand("DynamicBlock.EditFaceActions", state);
            return state.Enabled;
        }
    }
    /// <summary>
    /// Null-safe. A parameter counts when any face action is attached to it, because removing the
    /// parameter removes that action too.
    /// </summary>
    private bool RemovesFaceAction(DynamicDefinitionItem item) =>
        item != null
        && (DynamicBlockEditSession.IsFaceAction(item.Kind)
            || (item.Kind.EndsWith("Parameter")
                && session.Items.Any(action => DynamicBlockEditSession.IsFaceAction(action.Kind)
                    && session.GetActionParameter(action.Id) == item.Id)));
    /// <summary>
    /// Example: when face actions are available every button stays enabled. When they are not and a
    /// face action is selected, edit, reposition, retarget and remove are disabled. When a
    /// parameter carrying a face action is selected, only remove is disabled.
    /// </summary>
    private void UpdateFaceActionLicenseState()
    {
        var canEdit = CanEditFaceActions;
        var faceActionSelected = !canEdit && Selected is not null && DynamicBlockEditSession.IsFaceAction(Selected.Kind);
        editButton.Enabled = repositionButton.Enabled = retargetButton.Enabled = !faceActionSelected;
        // Selected may be null here; RemovesFaceAction returns false for null.
        removeItemButton.Enabled = canEdit || !RemovesFaceAction(Selected!);
        if (faceActionSelected)
            status.Text = FaceActionLicenseMessage;
        else if (status.Text == FaceActionLicenseMessage)
            status.Text = EditorIdleHelp;
    }
    /// <summary>
    /// Returns true when face actions are available. Otherwise it refreshes the buttons, shows the
    /// message and returns false.
    /// </summary>
    private bool EnsureFaceActionLicense()
    {
        if (CanEditFaceActions)
            return true;
        UpdateFaceActionLicenseState();
        status.Text = FaceActionLicenseMessage;
        return false;
    }
    /// <summary>
    /// Edits the selected face action's settings in its form, checking availability before opening
    /// and again before storing.
    /// </summary>
    private void EditFaceAction()
    {
        if (!EnsureFaceActionLicense())
            return;
        var id = Selected!.Id;
        var settings = session.GetFaceActionSettings(id);
        using var dialog = new DynamicFaceActionForm(settings, Selected.Kind);
        // The license is checked again after the dialog, because it may have changed while the
        // dialog was open.
        if (dialog.ShowDialog(this) == DialogResult.OK && EnsureFaceActionLicense()) Change(() => session.PutFaceActionSettings(id, settings), id);
    }
    /// <summary>
    /// New settings start at the parameter's first point. The direction is the drawing-plane normal
    /// for a face rotation, and otherwise the unit vector from the first to the second point.
    /// Replacing starts from the stored settings.
    /// </summary>
    private void BeginFaceAction(int parameterId, DynamicActionKind kind, int replaceId)
    {
        if (!EnsureFaceActionLicense())
            return;
        var parameter = session.GetParameter(parameterId);
        var settings = replaceId != 0
            ? session.GetFaceActionSettings(replaceId)
            : new DynamicFaceActionSettings
            {
                Origin = parameter.First,
                Direction = kind == DynamicActionKind.FaceRotate
                    ? parameter.PlaneNormal
                    : (parameter.Second - parameter.First).Normalized
            };
        // The dialog is disposed before face picking starts, and a cancel stops the flow there.
        using (var dialog = new DynamicFaceActionForm(settings, DynamicBlockEditSession.ActionKindName(kind)))
        {
            if (dialog.ShowDialog(this) != DialogResult.OK)
                return;
        }
        if (!EnsureFaceActionLicense())
            return;
        // Replacing starts with the action's current faces, and a new action starts empty.
        var initial = replaceId == 0 ? Array.Empty<Face>() : session.GetFaceActionSelection(replaceId);
        // Clears the object selection so that the face selection starts without highlighted
        // objects.
        frame!.SelectedObjects = new GeoObjectList();
        frame.SetAction(new EditorFaceSelectionAction(initial, faces =>
        {
            // The license is checked again on confirm. Returning false keeps the selection
            // running.
            if (!EnsureFaceActionLicense())
                return false;
            try
            {
                var id = 0;
                // Change keeps the old selection, and the refresh that follows selects the new
                // face action.
                Change(() => id = session.AddFaceAction(parameterId, kind, faces, settings, replaceId));
                RefreshItems(id);
                status.Text = DialogText.Get("3D面の動作を登録しました。「動作テスト」で寸法を変更できます。");
                return true;
            }
            catch (Exception ex) when (ex is ArgumentException or InvalidOperationException)
            {
                MessageBox.Show(this, ex.Message, DialogText.Get("3D面の動作"));
                return false;
            }
        }, count => status.Text = DialogText.Get("対象面をクリック（") + count + DialogText.Get("面）。再クリックで解除。ドラッグ：左→右は囲んだ面、右→左は枠にかかる面を追加（奥の面も対象）。Enter／右クリックで確定、Escで取消。中ボタンで視点操作。")));
        canvas.Focus();
    }
    /// <summary>
    /// Builds the 3D toolbar from eleven view and plane commands, with host images where they
    /// exist. It adds a view direction split button, a work plane menu and display toggles, places
    /// the toolbar in a new layout row, and switches to isometric view when the drawing has solids.
    /// </summary>
    private void Initialize3DTools()
    {
        // Toolbar items come out in the same order as the command ids, which the image list and
        // index 7 below rely on.
        var toolStrip = ToolBars.MakeToolStrip(new[]
        {
            "MenuId.Zoom.Total", "MenuId.Zoom.Detail", "MenuId.Zoom.DetailPlus", "MenuId.Zoom.DetailMinus",
            "MenuId.ZAxisUp", "MenuId.ViewPoint", "MenuId.ViewFixPoint", "MenuId.Projection.Direction",
            "MenuId.DrawingPlane.UcsFlipZ", "MenuId.DrawingPlane.UcsSetXDirection", "MenuId.DrawingPlane.UcsSetOrigin"
        }, "BlockEditor3DView", frame!);
        toolStrip.GripStyle = ToolStripGripStyle.Hidden;
        toolStrip.Dock = DockStyle.None;
        toolStrip.AutoSize = true;
        // Order must match the command list above: image i goes to toolbar item i.
        string[] visibleImages = { "ToolStripButton4", "ToolStripButton7", "ToolStripButton5", "ToolStripButton6", "Z_AX1", "ToolStripButton13", "ToolStripButton12", "ToolStripSplitButton1", "UCS_Z_FILIP", "UCS_X_PT", "UCS_BASE" };
        for (var i = 0; i < visibleImages.Length; i++)
        {
            var image = HostToolImage(visibleImages[i]);
            // Items keep their default look when the host has no image of that name.
            if (image != null) { toolStrip.Items[i].Image = image; toolStrip.Items[i].DisplayStyle = ToolStripItemDisplayStyle.Image; }
        }
        {
            // Item 7 is the projection direction command. It is replaced by a split button holding
            // all view directions.
            var source = toolStrip.Items[7];
            toolStrip.Items.RemoveAt(7);
            source.Dispose();
            toolStrip.Items.Insert(7, CreateViewDirectionButton(toolStrip));
        }
        toolStrip.Items.Add(new ToolStripSeparator());
        var workPlane = new ToolStripDropDownButton(DialogText.Get("作業平面"));
        // Each entry holds the plane command suffix, the menu text and the name of its image
        // resource.
        var planes = new (string Command, string Text, string Resource)[]
        {
            ("StandardXY", DialogText.Get("作業平面XY"), "ワークプレーンXY24"), ("StandardXY.Offset", DialogText.Get("作業平面XYオフセット"), "ワークプレーンXYオフセット24"),
            ("StandardXZ", DialogText.Get("作業平面XZ"), "ワークプレーンXZ24"), ("StandardXZ.Offset", DialogText.Get("作業平面XZオフセット"), "ワークプレーンXZオフセット24"),
            ("StandardYZ", DialogText.Get("作業平面YZ"), "ワークプレーンYZ24"), ("StandardYZ.Offset", DialogText.Get("作業平面YZオフセット"), "ワークプレーンYZオフセット24"),
            ("Current.Offset", DialogText.Get("作業平面オフセット"), "作業平面オフセット24"), ("Tangential", DialogText.Get("モデル上の面"), "作業平面要素上面24"),
            ("AngleToFace", DialogText.Get("面とエッジと角度"), "作業平面面とエッジと角度24"), ("OfCurve", DialogText.Get("パスと曲線平面"), "作業平面パス曲線平面24"),
            ("Three.Points", DialogText.Get("作業平面3点"), "作業平面3点24"), ("Path.Perpendicular", DialogText.Get("作業平面パスに垂直"), "作業平面パスに垂直24"),
            ("WcsXAngle", DialogText.Get("WCS X角度"), "WCSX回転24"), ("WcsYAngle", DialogText.Get("WCS Y角度"), "WCSY回転24"),
            ("WcsZAngle", DialogText.Get("WCS Z角度"), "WCSZ回転24"), ("UcsXAngle", DialogText.Get("UCS X角度"), "UCSX回転24"),
            ("UcsYAngle", DialogText.Get("UCS Y角度"), "UCSY回転24"), ("UcsZAngle", DialogText.Get("UCS Z角度"), "UCSZ回転24")
        };
        foreach (var (plane, text, imageResource) in planes)
        {
            var command = "MenuId.DrawingPlane." + plane;
            // The image comes from the host's resources, and otherwise from the shared button
            // images by command.
            var item = new ToolStripMenuItem(text) { Name = command, Image = EditorCommandImage(command, imageResource) };
            // Work plane commands behave like the drawing buttons: they switch to the first tab,
            // run as repeatable and focus the canvas.
            item.Click += (_, _) => { tabs.SelectedIndex = 0; canvas.ExecuteRepeatableCommand(command); canvas.Focus(); };
            workPlane.DropDownItems.Add(item);
        }
        workPlane.Image = EditorCommandImage("MenuId.DrawingPlane.StandardXY", "ワークプレーンXY24");
        toolStrip.Items.Add(workPlane);
        // Starts from whether the view currently shows the drawing plane, and writes the new state
        // back on each click.
        var showPlane = new ToolStripButton(DialogText.Get("作業平面を表示")) { Name = "showWorkPlane", CheckOnClick = true, Checked = frame!.ActiveView!.Projection.ShowDrawingPlane, Image = HostToolImage("WorkPlaneONOFF") };
        if (showPlane.Image != null) showPlane.DisplayStyle = ToolStripItemDisplayStyle.Image;
        showPlane.Click += (_, _) => { frame.ActiveView.Projection.ShowDrawingPlane = showPlane.Checked; frame.ActiveView.InvalidateAll(); };
        toolStrip.Items.Add(showPlane);
        // The coordinate marks are global settings read with a default of true, so a change also
        // applies outside the editor.
        var marks = new[] { ("Display.WorldCoordinateMark.Show", "WCSを表示", "WCS_ON_OFF"), ("Display.UserCoordinateMark.Show", "UCSを表示", "UCS_ON_OFF") };
        for (var i = 0; i < marks.Length; i++)
        {
            var (key, text, imageResource) = marks[i];
            var button = new ToolStripButton(text) { CheckOnClick = true, Checked = Settings.GlobalSettings.GetBoolValue(key, true), Image = HostToolImage(imageResource) };
            if (button.Image != null) button.DisplayStyle = ToolStripItemDisplayStyle.Image;
            button.Click += (_, _) => { Settings.GlobalSettings.SetValue(key, button.Checked); frame.ActiveView.InvalidateAll(); };
            toolStrip.Items.Add(button);
        }
        // Starts checked, and each click sets whether the view's projection shows faces.
        var faces = new ToolStripButton(DialogText.Get("面表示")) { CheckOnClick = true, Checked = true };
        faces.Click += (_, _) => { frame.ActiveView.Projection.ShowFaces = faces.Checked; frame.ActiveView.InvalidateAll(); };
        toolStrip.Items.Add(faces);
        layout.SuspendLayout();
        // Inserts row 3 for the 3D toolbar. The split and status move down one row to 4 and 5.
        layout.RowCount++;
        layout.RowStyles.Insert(3, new RowStyle(SizeType.AutoSize));
        layout.SetRow(status, 5);
        layout.SetRow(split, 4);
        // Does not wrap, so a toolbar wider than the form scrolls sideways instead of growing
        // taller.
        var toolArea = new FlowLayoutPanel { Dock = DockStyle.Fill, AutoSize = true, AutoScroll = true, WrapContents = false, Name = "editor3DTools" };
        toolArea.Controls.Add(toolStrip);
        layout.Controls.Add(toolArea, 0, 3);
        layout.ResumeLayout(true);
        // Drawings with solids or shells start in isometric view.
        if (session.Geometry.Cast<IGeoObject>().Any(g => g is Solid or Shell))
            frame.OnCommand("MenuId.Projection.Direction.Isometric");
    }
    /// <summary>
    /// Null when the host has no item of that name or the item has no image.
    /// </summary>
    private Image? HostToolImage(string name) => HostToolItem(name)?.Image;
    /// <summary>
    /// Searches the control tree of the parent's form for a toolbar item by name. Finding inside
    /// ToolStrip items includes their drop-down children. The first match wins, and without a host
    /// form the result is null.
    /// </summary>
    private ToolStripItem? HostToolItem(string name)
    {
        var host = parentFrame?.ActiveView?.Canvas as Control;
        var hostForm = host?.FindForm();
        if (hostForm is not null)
            return Find(hostForm, name);
        return null;

        // Depth-first: a strip's own items are checked before its child controls.
        static ToolStripItem? Find(Control control, string name)
        {
            if (control is ToolStrip strip)
            {
                var item = strip.Items.Find(name, true).FirstOrDefault();
                if (item is not null)
                    return item;
            }
            foreach (Control child in control.Controls)
            {
                var item = Find(child, name);
                if (item is not null)
                    return item;
            }
            return null;
        }
    }
    /// <summary>
    /// Looks first for the named image in the host assembly's resources, and then for the command's
    /// image in the shared list. It returns null when neither exists.
    /// </summary>
    private Image? EditorCommandImage(string command, string? resource)
    {
        var host = parentFrame?.ActiveView?.Canvas as Control;
        var assembly = host?.FindForm()?.GetType().Assembly;
        var resourceBaseName = assembly?.GetManifestResourceNames()
            .FirstOrDefault(n => n.EndsWith(".Resources.resources", StringComparison.Ordinal));
        if (!string.IsNullOrEmpty(resource) && resourceBaseName is not null)
        {
            // ResourceManager expects the base name without the ".resources" suffix.
            var resources = new ResourceManager(resourceBaseName[..^".resources".Length], assembly!);
            if (resources.GetObject(resource) is Image image) return image;
        }
        var index = MenuResource.FindImageIndex(command);
        // Falls back to the shared button image list when the index is in range, and to null
        // otherwise.
        return index >= 0 && index < ButtonImages.ButtonImageList.Images.Count ? ButtonImages.ButtonImageList.Images[index] : null;
    }
    /// <summary>
    /// Keeps FilterLookupMouse attached to every selection action the frame starts, and cancels
    /// drags when the canvas loses capture.
    /// </summary>
    private void InitializeLookupDragging()
    {
        frame!.ActionStartedEvent += AttachLookupSelection;
        frame.ActionTerminatedEvent += DetachLookupSelection;
        // Covers the action already running before these subscriptions existed.
        AttachLookupSelection(frame.ActiveAction);
        canvas.MouseCaptureChanged += LookupCaptureChanged;
    }
    /// <summary>
    /// Adds the lookup mouse filter to a selection action the first time it starts. Any other
    /// action is ignored.
    /// </summary>
    private void AttachLookupSelection(RalveLin.Actions.Action action)
    {
        // The HashSet stops the same selection action from being subscribed twice.
        if (action is not SelectObjectsAction selection || !lookupSelections.Add(selection)) return;
        selection.FilterMouseMessagesEvent += FilterLookupMouse;
    }
    /// <summary>
    /// Removes the filter only from selection actions that were attached.
    /// </summary>
    private void DetachLookupSelection(RalveLin.Actions.Action action)
    {
        if (action is not SelectObjectsAction selection || !lookupSelections.Remove(selection)) return;
        selection.FilterMouseMessagesEvent -= FilterLookupMouse;
    }
    /// <summary>
    /// Hit-tests the lookup marker in screen pixels. Example: marker at 100,100 at 96 dpi accepts X
    /// and Y from 91 to 109. Hovering there shows the move cursor, and a left press starts a drag
    /// action. Every other event passes through.
    /// </summary>
    private void FilterLookupMouse(SelectObjectsAction.MouseAction action, RalveLin.Substitutes.MouseEventArgs e, IView view, ref bool handled)
    {
        if (handled || overlayParameter?.Kind != DynamicParameterKind.Lookup || lookupPositionDrag != null) return;
        // Projects the stored position, not the drag preview, to screen coordinates.
        var marker = view.Projection.ProjectF(overlayParameter!.First);
        // The hit box is 9 pixels at 96 dpi and scales with DPI, for example 13.5 at 144 dpi.
        var tolerance = 9 * canvas.ScreenDpi / 96.0;
        if (Math.Abs(marker.X - e.X) > tolerance || Math.Abs(marker.Y - e.Y) > tolerance) return;
        // Hovering the marker with no button shows the move cursor and consumes the event.
        if (action == SelectObjectsAction.MouseAction.Move && e.Button == RalveLin.Substitutes.MouseButtons.None) { view.SetCursor("SizeAll"); handled = true; return; }
        // Only a left button press starts a drag. Other buttons and moves with a button held pass
        // through.
        if (action != SelectObjectsAction.MouseAction.Down || e.Button != RalveLin.Substitutes.MouseButtons.Left) return;
        handled = true;
        // The id is captured, so the drop updates this parameter even if the selection changes
        // during the drag.
        var id = overlayParameter.Id;
        // The callbacks run in this order: preview on each move, commit on drop, and the end
        // callback on finish or cancel.
        lookupPositionDrag = new(overlayParameter.First, new Point(e.X, e.Y),
            point => { lookupPositionPreview = point; InvalidateLookupMarker(); },
            point =>
            {
                // A lookup has one point, so both ends are set to the dropped point in one undo
                // step.
                try { var settings = session.GetParameter(id); settings.Second = settings.First = point; Change(() => session.PutParameter(settings), id); }
                catch (Exception ex) when (ex is ArgumentException or InvalidOperationException)
                { MessageBox.Show(this, ex.Message, DialogText.Get("ルックアップの位置"), MessageBoxButtons.OK, MessageBoxIcon.Information); }
            },
            () =>
            {
                // The drag is cleared before capture is released. The capture-change handler then
                // finds no drag and does not escape twice.
                lookupPositionDrag = null; lookupPositionPreview = null;
                canvas.Capture = false;
                if (!released) { status.Text = LookupDragHelp; InvalidateLookupMarker(); }
            });
        frame!.SetAction(lookupPositionDrag);
        // Capture keeps move events arriving outside the canvas. Losing it cancels the drag
        // through LookupCaptureChanged.
        canvas.Capture = true;
        canvas.Focus();
    }
    /// <summary>
    /// Invalidates the whole display rectangle of the active aspect, so the old and the new marker
    /// positions are both redrawn.
    /// </summary>
    private void InvalidateLookupMarker()
    {
        var view = frame?.ActiveView;
        view?.Invalidate(PaintBuffer.DrawingAspect.Active, view.DisplayRectangle);
    }
    private void LookupCaptureChanged(object? sender, EventArgs e)
    {
        // Losing mouse capture, for example to another window, cancels a drag in progress.
        if (!canvas.Capture) lookupPositionDrag?.OnEscape();
    }
    /// <summary>
    /// Any running drag is escaped before the handlers are removed. Every selection still
    /// subscribed is then detached and the set cleared.
    /// </summary>
    private void DisposeLookupDragging()
    {
        lookupPositionDrag?.OnEscape();
        canvas.MouseCaptureChanged -= LookupCaptureChanged;
        frame!.ActionStartedEvent -= AttachLookupSelection;
        frame.ActionTerminatedEvent -= DetachLookupSelection;
        foreach (var selection in lookupSelections) selection.FilterMouseMessagesEvent -= FilterLookupMouse;
        lookupSelections.Clear();
    }
    /// <summary>
    /// Copies the host's view direction split button, its text, image, fonts and scaling, where
    /// present. It then adds nine direction items whose commands share one prefix.
    /// </summary>
    private ToolStripSplitButton CreateViewDirectionButton(ToolStrip strip)
    {
        // The button part repeats this command. It starts with isometric and follows the last item
        // clicked.
        var lastCommand = "MenuId.Projection.Direction.Isometric";
        var source = HostToolItem("ToolStripSplitButton1");
        var button = new ToolStripSplitButton(source?.Text ?? DialogText.Get("視点方向")) { Name = "editorViewDirection", DisplayStyle = ToolStripItemDisplayStyle.Image, Image = source?.Image ?? EditorCommandImage(lastCommand, null), ImageTransparentColor = source?.ImageTransparentColor ?? Color.Magenta };
        if (source is ToolStripDropDownItem sourceDropDown)
        {
            // Matching the host's image scaling keeps the copied images at the host's size.
            if (source.Owner != null) strip.ImageScalingSize = source.Owner.ImageScalingSize;
            button.Font = source.Font;
            button.DropDown.Font = sourceDropDown.DropDown.Font;
            button.DropDown.ImageScalingSize = sourceDropDown.DropDown.ImageScalingSize;
        }
        var directions = new (string Source, string Text, string Direction)[]
        {
            ("TOP_ToolStripMenuItem", DialogText.Get("上面"), "FromTop"), ("FRONT_ToolStripMenuItem", DialogText.Get("正面"), "FromFront"),
            ("RIGHT_ToolStripMenuItem", DialogText.Get("右面"), "FromRight"), ("LEFT_ToolStripMenuItem", DialogText.Get("左面"), "FromLeft"),
            ("ISO_ToolStripMenuItem", DialogText.Get("アイソメ(南東)"), "Isometric"), ("ISO2_ToolStripMenuItem", DialogText.Get("アイソメ(南西)"), "Isometric2"),
            ("ISO3_ToolStripMenuItem", DialogText.Get("アイソメ(北東)"), "Isometric3"), ("ISO4_ToolStripMenuItem", DialogText.Get("アイソメ(北西)"), "Isometric4"),
            ("WorkPlane_ToolStripMenuItem", DialogText.Get("作業平面"), "FromDrawingPlane")
        };
        foreach (var (sourceName, text, direction) in directions)
        {
            var command = "MenuId.Projection.Direction." + direction;
            var sourceItem = HostToolItem(sourceName);
            // The item uses the host item's text and image when present. Otherwise the
            // drawing-plane item gets no image, and the rest use their command image or the
            // isometric one.
            var item = new ToolStripMenuItem(sourceItem?.Text ?? text) { Name = command, Image = sourceItem != null ? sourceItem.Image : (direction == "FromDrawingPlane" ? null : EditorCommandImage(command, null) ?? EditorCommandImage("MenuId.Projection.Direction.Isometric", null)) };
            // The drawing-plane direction has no own image, so the first item's image is shown.
            item.Click += (_, _) => { frame!.OnCommand(command); lastCommand = command; button.Image = direction == "FromDrawingPlane" ? button.DropDownItems[0].Image : item.Image; canvas.Invalidate(); };
            button.DropDownItems.Add(item);
        }
        // Clicking the button part repeats the last chosen direction.
        button.ButtonClick += (_, _) => { frame!.OnCommand(lastCommand); canvas.Invalidate(); };
        return button;
    }
    /// <summary>
    /// Places the editor over its owner or the parent's form, using the restore bounds of a
    /// minimized parent and the work area of that form's screen.
    /// </summary>
    private void PositionNearParent()
    {
        var parentForm = Owner ?? ((parentFrame?.ActiveView?.Canvas as Control)?.FindForm());
        var screen = parentForm == null ? Screen.FromControl(this).WorkingArea : Screen.FromControl(parentForm).WorkingArea;
        var parent = parentForm == null ? screen : parentForm.WindowState == FormWindowState.Minimized ? parentForm.RestoreBounds : parentForm.Bounds;
        // The window is set to normal so that the Bounds assignment below takes effect.
        WindowState = FormWindowState.Normal;
        // The minimum size shrinks to fit the screen so the bounds always fit the work area.
        MinimumSize = new Size(Math.Min(MinimumSize.Width, screen.Width), Math.Min(MinimumSize.Height, screen.Height));
        Bounds = GetEditorBounds(parent, screen, MinimumSize, parentForm?.ScreenDpi ?? this.ScreenDpi);
    }

    /// <summary>
    /// Computes the editor window as 90% of the part of the parent that lies on the work area,
    /// offset down and right by 32 logical pixels. Example: parent 1920x1080 at 0,0, work area
    /// 1920x1040, minimum 980x680, 96 dpi gives overlap 1920x1040, size 1728x936 and offset 32, so
    /// the result is (32, 32, 1728, 936). At 144 dpi the offset becomes 48.
    /// </summary>
    internal static Rectangle GetEditorBounds(Rectangle parent, Rectangle workArea, Size minimum, int dpi)
    {
        var overlap = Rectangle.Intersect(parent, workArea);
        // A parent that lies wholly off this screen has an empty intersection, so the whole work
        // area is used instead.
        if (overlap.Width <= 0 || overlap.Height <= 0)
            overlap = workArea;
        // Width and height are capped at the work area. This keeps Right - width at or above Left,
        // so the Math.Clamp calls below never receive min > max.
        var editorWidth = Math.Min(workArea.Width, Math.Max(minimum.Width, (int)Math.Round(overlap.Width * 0.9)));
        var editorHeight = Math.Min(workArea.Height, Math.Max(minimum.Height, (int)Math.Round(overlap.Height * 0.9)));
        // Never below 1, so even a tiny dpi still moves the editor off the parent's corner.
        var offset = Math.Max(1, (int)Math.Round(32d * dpi / 96d));
        // Clamping keeps the window fully inside the work area. The offset gives way first when
        // the window would spill past the right or bottom edge.
        var left = Math.Clamp(overlap.Left + offset, workArea.Left, workArea.Right - editorWidth);
        var top = Math.Clamp(overlap.Top + offset, workArea.Top, workArea.Bottom - editorHeight);
        return new Rectangle(left, top, editorWidth, editorHeight);
    }
    /// <summary>
    /// Sizes the property panel to match the parent's control center width, converted to this
    /// form's DPI plus the panel's own chrome. The split keeps its canvas minimum, and nothing
    /// changes when the parent panel is missing or has no width.
    /// </summary>
    private void MatchParentPropertyWidth()
    {
        var parentFrame = this.parentFrame?.ControlCenter as Control;
        if (parentFrame == null || parentFrame.Width <= 0) return;
        // Forces layout so split and panel widths are real sizes before they are measured.
        PerformLayout();
        // Converts the parent's panel width into this form's DPI. Example: 300 px at 96 dpi
        // becomes 450 px at 144 dpi.
        var parentWidth = (int)Math.Round(parentFrame.Width * (double)this.ScreenDpi / parentFrame.ScreenDpi);
        // Chrome is whatever Panel2 adds around the property grid: borders, tab headers and
        // padding.
        var chrome = split.Panel2.Width - properties.Width;
        // Example: 1234 wide, a splitter width of 4 and a canvas minimum of 400 give a maximum of
        // 830.
        var maximum = split.ClientSize.Width - split.SplitterWidth - split.Panel1MinSize;
        // The width is bounded so the canvas keeps at least Panel1MinSize. The bound is at least 1
        // even when the split is narrower than the canvas minimum.
        var minimum = Math.Clamp(parentWidth + chrome, 1, Math.Max(1, maximum));
        // Panel2MinSize is lowered first. Otherwise setting SplitterDistance could conflict with
        // the designer minimum of 325.
        split.Panel2MinSize = Math.Min(split.Panel2MinSize, minimum);
        // Continuing the example: a parent width of 450 and chrome of 8 give 458, so the splitter
        // sits at 1234 - 4 - 458 = 772.
        split.SplitterDistance = split.ClientSize.Width - split.SplitterWidth - minimum;
    }

    /// <summary>
    /// Pairs each mode check box with its snap flag. Tracking is not a mode flag and is handled
    /// separately.
    /// </summary>
    private (CheckBox Control, SnapModes Mode)[] SnapControls =>
    [
        (snapPointsCheck, SnapModes.SNAP_POINT), (snapOnObjectCheck, SnapModes.ON_LINE),
        (snapCenterCheck, SnapModes.CENTER), (snapPerpendicularCheck, SnapModes.OR_POINT),
        (snapTangentCheck, SnapModes.TANGENT), (snapIntersectionCheck, SnapModes.IN),
        (snapSurfaceCheck, SnapModes.SURFACE), (snapGridCheck, SnapModes.GRID),
        (snapOrthoCheck, SnapModes.Ortho)
    ];

    /// <summary>
    /// Captures the global snap settings, copies the parent's snap mode into the editor frame, and
    /// wires the check boxes in both directions.
    /// </summary>
    private void InitializeSnapping()
    {
        // Global snap settings are remembered before the editor changes them, and restored on
        // dispose.
        previousSavedSnapMode = Settings.GlobalSettings.GetIntValue("KeepState.SnapMode", 0);
        previousObjectSnapTracking = Settings.GlobalSettings.GetBoolValue("Snap.ObjectSnapTracking", false);
        snappingInitialized = true;
        // The editor starts with the parent's snap modes, or keeps its own when there is no
        // parent.
        frame!.SnapMode = parentFrame?.SnapMode ?? frame.SnapMode;
        foreach (var (control, mode) in SnapControls)
            control.CheckedChanged += (_, _) =>
            {
                // Changes made by RefreshSnapControls are skipped so they do not feed back into
                // the snap mode.
                if (updatingSnapping || frame == null) return;
                // Example: checking the center box ORs in CENTER, and unchecking it clears only
                // that bit.
                frame.SnapMode = control.Checked ? frame.SnapMode | mode : frame.SnapMode & ~mode;
                canvas.Invalidate();
            };
        snapTrackingCheck.CheckedChanged += (_, _) =>
        {
            if (updatingSnapping || frame == null) return;
            // Tracking is a global setting, so the polar tracking lines are cleared in every view
            // and redrawn.
            Settings.GlobalSettings.SetValue("Snap.ObjectSnapTracking", snapTrackingCheck.Checked);
            foreach (var view in frame.AllViews) { view.ClearPolarTrackingLine(); view.InvalidateAll(); }
        };
        // Changes made elsewhere to the snap mode or tracking update the boxes through
        // RefreshSnapSettings.
        frame.SettingChangedEvent += RefreshSnapSettings;
        RefreshSnapControls();
    }

    /// <summary>
    /// Reacts only to the two settings the boxes show. Every other setting is ignored.
    /// </summary>
    private void RefreshSnapSettings(string name, object? value)
    {
        if (name is "KeepState.SnapMode" or "Snap.ObjectSnapTracking") RefreshSnapControls();
    }

    /// <summary>
    /// Sets each box from the frame, with updatingSnapping set so that no box handler writes back.
    /// Nothing happens before the frame exists.
    /// </summary>
    private void RefreshSnapControls()
    {
        if (frame == null) return;
        updatingSnapping = true;
        try
        {
            foreach (var (control, mode) in SnapControls) control.Checked = frame.SnapMode.HasFlag(mode);
            snapTrackingCheck.Checked = frame.GetBooleanSetting("Snap.ObjectSnapTracking", false);
        }
        finally { updatingSnapping = false; }
    }

    /// <summary>
    /// Writes the snap mode and the tracking setting back to the global settings once, after the
    /// editor's changes.
    /// </summary>
    private void RestoreParentSnapping()
    {
        if (!snappingInitialized) return;
        snappingInitialized = false;
        // Writes back the parent frame's current snap mode, or the saved value when there is no
        // parent.
        Settings.GlobalSettings.SetValue("KeepState.SnapMode",
            parentFrame == null ? previousSavedSnapMode : (int)parentFrame.SnapMode);
        Settings.GlobalSettings.SetValue("Snap.ObjectSnapTracking", previousObjectSnapTracking);
    }
    /// <summary>
    /// The first disposing call removes the lookup, settings and paint handlers, disconnects the
    /// views, disposes the frame and restores snap settings. Later calls skip all of that.
    /// </summary>
    protected override void Dispose(bool disposing)
    {
        // The released flag makes teardown run once. Pending callbacks check it and do nothing
        // afterwards.
        if (disposing && !released)
        {
            released = true;
            if (frame != null)
            {
                DisposeLookupDragging();
                frame.SettingChangedEvent -= RefreshSnapSettings;
                frame.ActiveView?.RemovePaintHandler(PaintBuffer.DrawingAspect.Active, PaintParameter);
                // Views are disconnected from their canvases before the frame is disposed.
                foreach (var view in frame.AllViews)
                    if (view.Canvas is not null) view.Disconnect(view.Canvas);
                // The frame is cleared right after disposal, so any later frame?. access sees
                // null. Snap settings are written back only when a frame was built.
                frame.Dispose(false); frame = null; RestoreParentSnapping();
            }
        }
        // Components such as the tooltips are disposed on every disposing call, outside the
        // once-only guard.
        if (disposing) components?.Dispose();
        base.Dispose(disposing);
    }

    /// <summary>
    /// Owns the two tooltips, which are disposed with it.
    /// </summary>
    private IContainer? components;
    /// <summary>
    /// Starts with five rows. Initialize3DTools inserts a sixth for the 3D toolbar.
    /// </summary>
    private TableLayoutPanel layout;
    private FlowLayoutPanel commands;
    private FlowLayoutPanel drawing;
    private FlowLayoutPanel snapping;
    /// <summary>
    /// Each of the nine mode boxes is paired with one snap flag in SnapControls.
    /// </summary>
    private CheckBox snapPointsCheck;
    private CheckBox snapOnObjectCheck;
    private CheckBox snapCenterCheck;
    private CheckBox snapPerpendicularCheck;
    private CheckBox snapTangentCheck;
    private CheckBox snapIntersectionCheck;
    private CheckBox snapSurfaceCheck;
    private CheckBox snapGridCheck;
    private CheckBox snapOrthoCheck;
    /// <summary>
    /// Mirrors the global object snap tracking setting, and F11 toggles it.
    /// </summary>
    private CheckBox snapTrackingCheck;
    private ToolTip snapToolTip;
    /// <summary>
    /// Panel2 is fixed, so resizing the form widens the canvas while the property panel keeps its
    /// width.
    /// </summary>
    private SplitContainer split;
    private CadCanvas canvas;
    private PropertiesExplorer properties;
    /// <summary>
    /// Tab 0 holds the property explorer and tab 1 the definition setup. Code switches between them
    /// by index.
    /// </summary>
    private TabControl tabs;
    private TabPage geometryTab;
    private TabPage definitionTab;
    private TableLayoutPanel setup;
    private FlowLayoutPanel parameters;
    /// <summary>
    /// Holds the session's DynamicDefinitionItem objects. Its selection decides what most operation
    /// buttons act on.
    /// </summary>
    private ListBox items;
    private FlowLayoutPanel operations;
    private FlowLayoutPanel visibilityTools;
    /// <summary>
    /// A drop-down list, so states.Text is always the name of the selected state.
    /// </summary>
    private ComboBox states;
    private FlowLayoutPanel stateButtons;
    /// <summary>
    /// The single hint line that most operations write to.
    /// </summary>
    private Label status;
    private Label nameLabel;
    private Label visibilityLabel;
    private TextBox name;
    private Button basePointButton;
    private Button testButton;
    private Button saveButton;
    private Button saveAsButton;
    private Button discardButton;
    private Button closeEditorButton;
    private Button selectButton;
    private Button lineButton;
    private Button polylineButton;
    private Button rectangleButton;
    private Button circleButton;
    private Button arcButton;
    private Button moveButton;
    private Button copyButton;
    private Button deleteButton;
    private Button undoButton;
    private Button redoButton;
    private Button fitButton;
    private Button distanceButton;
    private Button rotationButton;
    private Button flipButton;
    private Button visibilityButton;
    private Button xyButton;
    private Button polarButton;
    private Button lookupButton;
    private Button baseParameterButton;
    private Button alignmentButton;
    private Button pointButton;
    private Button editButton;
    private Button repositionButton;
    private Button addActionButton;
    private Button retargetButton;
    private Button removeItemButton;
    private Button lookupTableButton;
    private Button addStateButton;
    private Button registerStateButton;
    private Button renameStateButton;
    private Button removeStateButton;
    private Button defaultStateButton;
    private Button stateParametersButton;
    private ToolTip toolTip1;

    /// <summary>
    /// Creates and lays out every control, with texts, images and tooltips from the form's
    /// resources. The local helpers at the end set the shared button and check box properties. The
    /// perpendicular snap box is created hidden, yet SnapControls still sets it from the snap mode.
    /// </summary>
    private void InitializeComponent()
    {
        components = new Container();
        var resources = new ComponentResourceManager(typeof(DynamicBlockEditorForm));
        layout = new TableLayoutPanel();
        commands = new FlowLayoutPanel();
        nameLabel = new Label();
        name = new TextBox();
        basePointButton = new Button();
        testButton = new Button();
        saveButton = new Button();
        saveAsButton = new Button();
        discardButton = new Button();
        closeEditorButton = new Button();
        drawing = new FlowLayoutPanel();
        selectButton = new Button();
        lineButton = new Button();
        polylineButton = new Button();
        rectangleButton = new Button();
        circleButton = new Button();
        arcButton = new Button();
        moveButton = new Button();
        copyButton = new Button();
        deleteButton = new Button();
        undoButton = new Button();
        redoButton = new Button();
        fitButton = new Button();
        snapping = new FlowLayoutPanel();
        snapGridCheck = new CheckBox();
        snapOrthoCheck = new CheckBox();
        snapPointsCheck = new CheckBox();
        snapOnObjectCheck = new CheckBox();
        snapCenterCheck = new CheckBox();
        snapPerpendicularCheck = new CheckBox();
        snapTangentCheck = new CheckBox();
        snapIntersectionCheck = new CheckBox();
        snapSurfaceCheck = new CheckBox();
        snapTrackingCheck = new CheckBox();
        split = new SplitContainer();
        canvas = new CadCanvas();
        tabs = new TabControl();
        geometryTab = new TabPage();
        properties = new PropertiesExplorer();
        definitionTab = new TabPage();
        setup = new TableLayoutPanel();
        parameters = new FlowLayoutPanel();
        distanceButton = new Button();
        rotationButton = new Button();
        flipButton = new Button();
        visibilityButton = new Button();
        xyButton = new Button();
        polarButton = new Button();
        lookupButton = new Button();
        baseParameterButton = new Button();
        alignmentButton = new Button();
        pointButton = new Button();
        items = new ListBox();
        operations = new FlowLayoutPanel();
        editButton = new Button();
        repositionButton = new Button();
        addActionButton = new Button();
        retargetButton = new Button();
        removeItemButton = new Button();
        lookupTableButton = new Button();
        visibilityTools = new FlowLayoutPanel();
        visibilityLabel = new Label();
        states = new ComboBox();
        stateButtons = new FlowLayoutPanel();
        addStateButton = new Button();
        registerStateButton = new Button();
        renameStateButton = new Button();
        removeStateButton = new Button();
        defaultStateButton = new Button();
        stateParametersButton = new Button();
        status = new Label();
        snapToolTip = new ToolTip(components);
        toolTip1 = new ToolTip(components);
        layout.SuspendLayout();
        commands.SuspendLayout();
        drawing.SuspendLayout();
        snapping.SuspendLayout();
        ((ISupportInitialize)split).BeginInit();
        split.Panel1.SuspendLayout();
        split.Panel2.SuspendLayout();
        split.SuspendLayout();
        tabs.SuspendLayout();
        geometryTab.SuspendLayout();
        definitionTab.SuspendLayout();
        setup.SuspendLayout();
        parameters.SuspendLayout();
        operations.SuspendLayout();
        visibilityTools.SuspendLayout();
        stateButtons.SuspendLayout();
        SuspendLayout();

        layout.ColumnCount = 1;
        layout.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
        layout.Controls.Add(commands, 0, 0);
        layout.Controls.Add(drawing, 0, 1);
        layout.Controls.Add(snapping, 0, 2);
        layout.Controls.Add(split, 0, 3);
        layout.Controls.Add(status, 0, 4);
        layout.Dock = DockStyle.Fill;
        layout.Location = new Point(0, 0);
        layout.Name = "layout";
        layout.RowCount = 5;
        layout.RowStyles.Add(new RowStyle(SizeType.Absolute, 46F));
        layout.RowStyles.Add(new RowStyle());
        layout.RowStyles.Add(new RowStyle());
        layout.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
        layout.RowStyles.Add(new RowStyle(SizeType.Absolute, 42F));
        layout.Size = new Size(1240, 820);
        layout.TabIndex = 0;

        commands.AutoScroll = true;
        commands.Controls.Add(nameLabel);
        commands.Controls.Add(name);
        commands.Controls.Add(basePointButton);
        commands.Controls.Add(testButton);
        commands.Controls.Add(saveButton);
        commands.Controls.Add(saveAsButton);
        commands.Controls.Add(discardButton);
        commands.Controls.Add(closeEditorButton);
        commands.Dock = DockStyle.Fill;
        commands.Location = new Point(3, 3);
        commands.Name = "commands";
        commands.Size = new Size(1234, 40);
        commands.TabIndex = 0;
        commands.WrapContents = false;

        nameLabel.Location = new Point(3, 0);
        nameLabel.Name = "nameLabel";
        nameLabel.Size = new Size(80, 32);
        nameLabel.TabIndex = 0;
        nameLabel.Text = resources.GetString("nameLabel.Text");
        nameLabel.TextAlign = ContentAlignment.MiddleLeft;

        name.Location = new Point(89, 3);
        name.Name = "name";
        name.Size = new Size(230, 23);
        name.TabIndex = 1;

        SetUpButton(basePointButton, "basePointButton", 325, 3, 80, 2);
        SetUpButton(testButton, "testButton", 411, 3, 75, 3);
        SetUpButton(saveButton, "saveButton", 492, 3, 88, 4);
        SetUpButton(saveAsButton, "saveAsButton", 586, 3, 81, 5);
        SetUpButton(discardButton, "discardButton", 673, 3, 80, 6);
        SetUpButton(closeEditorButton, "closeEditorButton", 770, 3, 96, 7);
        closeEditorButton.Margin = new Padding(14, 3, 3, 3);

        drawing.AutoSize = true;
        drawing.AutoSizeMode = AutoSizeMode.GrowAndShrink;
        drawing.Controls.Add(selectButton);
        drawing.Controls.Add(lineButton);
        drawing.Controls.Add(polylineButton);
        drawing.Controls.Add(rectangleButton);
        drawing.Controls.Add(circleButton);
        drawing.Controls.Add(arcButton);
        drawing.Controls.Add(moveButton);
        drawing.Controls.Add(copyButton);
        drawing.Controls.Add(deleteButton);
        drawing.Controls.Add(undoButton);
        drawing.Controls.Add(redoButton);
        drawing.Controls.Add(fitButton);
        drawing.Dock = DockStyle.Fill;
        drawing.Location = new Point(3, 49);
        drawing.Name = "drawing";
        drawing.Size = new Size(1234, 36);
        drawing.TabIndex = 1;

        SetUpButton(selectButton, "selectButton", 3, 3, 75, 0);
        SetUpImageButton(lineButton, "lineButton", 84, 36, 1);
        SetUpImageButton(polylineButton, "polylineButton", 126, 36, 2);
        SetUpImageButton(rectangleButton, "rectangleButton", 168, 36, 3);
        SetUpImageButton(circleButton, "circleButton", 210, 36, 4);
        SetUpImageButton(arcButton, "arcButton", 252, 36, 5);
        SetUpImageButton(moveButton, "moveButton", 294, 36, 6);
        SetUpImageButton(copyButton, "copyButton", 336, 36, 7);
        SetUpImageButton(deleteButton, "deleteButton", 378, 36, 8);
        SetUpImageButton(undoButton, "undoButton", 420, 38, 9);
        SetUpImageButton(redoButton, "redoButton", 464, 36, 10);
        SetUpImageButton(fitButton, "fitButton", 506, 36, 11);

        snapping.AutoSize = true;
        snapping.AutoSizeMode = AutoSizeMode.GrowAndShrink;
        snapping.Controls.Add(snapGridCheck);
        snapping.Controls.Add(snapOrthoCheck);
        snapping.Controls.Add(snapPointsCheck);
        snapping.Controls.Add(snapOnObjectCheck);
        snapping.Controls.Add(snapCenterCheck);
        snapping.Controls.Add(snapPerpendicularCheck);
        snapping.Controls.Add(snapTangentCheck);
        snapping.Controls.Add(snapIntersectionCheck);
        snapping.Controls.Add(snapSurfaceCheck);
        snapping.Controls.Add(snapTrackingCheck);
        snapping.Dock = DockStyle.Fill;
        snapping.Location = new Point(3, 91);
        snapping.Name = "snapping";
        snapping.Size = new Size(1234, 38);
        snapping.TabIndex = 2;

        SetUpSnapCheck(snapGridCheck, "snapGridCheck", 0, 8);
        SetUpSnapCheck(snapOrthoCheck, "snapOrthoCheck", 32, 9);
        SetUpSnapCheck(snapPointsCheck, "snapPointsCheck", 64, 1);
        SetUpSnapCheck(snapOnObjectCheck, "snapOnObjectCheck", 96, 2);
        SetUpSnapCheck(snapCenterCheck, "snapCenterCheck", 128, 3);

        snapPerpendicularCheck.Appearance = Appearance.Button;
        snapPerpendicularCheck.AutoSize = true;
        snapPerpendicularCheck.Location = new Point(163, 3);
        snapPerpendicularCheck.MinimumSize = new Size(32, 32);
        snapPerpendicularCheck.Name = "snapPerpendicularCheck";
        snapPerpendicularCheck.Size = new Size(41, 32);
        snapPerpendicularCheck.TabIndex = 4;
        snapPerpendicularCheck.Text = resources.GetString("snapPerpendicularCheck.Text");
        snapPerpendicularCheck.TextAlign = ContentAlignment.MiddleCenter;
        snapToolTip.SetToolTip(snapPerpendicularCheck, resources.GetString("snapPerpendicularCheck.ToolTip"));
        snapPerpendicularCheck.Visible = false;

        SetUpSnapCheck(snapTangentCheck, "snapTangentCheck", 207, 5);
        SetUpSnapCheck(snapIntersectionCheck, "snapIntersectionCheck", 239, 6);
        SetUpSnapCheck(snapSurfaceCheck, "snapSurfaceCheck", 271, 7);

        snapTrackingCheck.Appearance = Appearance.Button;
        snapTrackingCheck.AutoSize = true;
        snapTrackingCheck.Margin = new Padding(8, 0, 0, 0);
        snapTrackingCheck.MinimumSize = new Size(100, 32);
        snapTrackingCheck.Name = "snapTrackingCheck";
        snapTrackingCheck.TabIndex = 10;
        snapTrackingCheck.Text = resources.GetString("snapTrackingCheck.Text");
        snapTrackingCheck.TextAlign = ContentAlignment.MiddleCenter;
        snapToolTip.SetToolTip(snapTrackingCheck, resources.GetString("snapTrackingCheck.ToolTip"));

        split.Dock = DockStyle.Fill;
        split.FixedPanel = FixedPanel.Panel2;
        split.Location = new Point(3, 135);
        split.Name = "split";
        split.Panel1.Controls.Add(canvas);
        split.Panel1MinSize = 400;
        split.Panel2.Controls.Add(tabs);
        split.Panel2MinSize = 325;
        split.Size = new Size(1234, 640);
        split.SplitterDistance = 864;
        split.TabIndex = 3;

        canvas.Dock = DockStyle.Fill;
        canvas.Frame = null;
        canvas.LastRepeatableCommandId = null;
        canvas.Location = new Point(0, 0);
        canvas.Name = "canvas";
        canvas.Size = new Size(864, 640);
        canvas.TabIndex = 0;

        tabs.Controls.Add(geometryTab);
        tabs.Controls.Add(definitionTab);
        tabs.Dock = DockStyle.Fill;
        tabs.Location = new Point(0, 0);
        tabs.Name = "tabs";
        tabs.SelectedIndex = 0;
        tabs.Size = new Size(366, 640);
        tabs.TabIndex = 0;

        geometryTab.Controls.Add(properties);
        geometryTab.Location = new Point(4, 24);
        geometryTab.Name = "geometryTab";
        geometryTab.Size = new Size(358, 612);
        geometryTab.TabIndex = 0;
        geometryTab.Text = resources.GetString("geometryTab.Text");

        properties.BackColor = Color.FromArgb(248, 249, 251);
        properties.Dock = DockStyle.Fill;
        properties.Frame = null;
        properties.Location = new Point(0, 0);
        properties.Name = "properties";
        properties.Size = new Size(358, 612);
        properties.TabIndex = 0;

        definitionTab.AutoScroll = true;
        definitionTab.Controls.Add(setup);
        definitionTab.Location = new Point(4, 24);
        definitionTab.Name = "definitionTab";
        definitionTab.Size = new Size(358, 612);
        definitionTab.TabIndex = 1;
        definitionTab.Text = resources.GetString("definitionTab.Text");

        setup.ColumnCount = 1;
        setup.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 20F));
        setup.Controls.Add(parameters, 0, 0);
        setup.Controls.Add(items, 0, 1);
        setup.Controls.Add(operations, 0, 2);
        setup.Controls.Add(visibilityTools, 0, 3);
        setup.Dock = DockStyle.Top;
        setup.Location = new Point(0, 0);
        setup.MinimumSize = new Size(0, 560);
        setup.Name = "setup";
        setup.RowCount = 4;
        setup.RowStyles.Add(new RowStyle(SizeType.Absolute, 114F));
        setup.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
        setup.RowStyles.Add(new RowStyle(SizeType.Absolute, 114F));
        setup.RowStyles.Add(new RowStyle(SizeType.Absolute, 185F));
        setup.Size = new Size(358, 560);
        setup.TabIndex = 0;

        parameters.AutoScroll = true;
        parameters.Controls.Add(distanceButton);
        parameters.Controls.Add(rotationButton);
        parameters.Controls.Add(flipButton);
        parameters.Controls.Add(visibilityButton);
        parameters.Controls.Add(xyButton);
        parameters.Controls.Add(polarButton);
        parameters.Controls.Add(lookupButton);
        parameters.Controls.Add(baseParameterButton);
        parameters.Controls.Add(alignmentButton);
        parameters.Controls.Add(pointButton);
        parameters.Dock = DockStyle.Fill;
        parameters.Location = new Point(3, 3);
        parameters.Name = "parameters";
        parameters.Size = new Size(352, 108);
        parameters.TabIndex = 0;

        SetUpButton(distanceButton, "distanceButton", 3, 3, 75, 0);
        SetUpButton(rotationButton, "rotationButton", 84, 3, 75, 1);
        SetUpButton(flipButton, "flipButton", 165, 3, 75, 2);
        SetUpButton(visibilityButton, "visibilityButton", 246, 3, 75, 3);
        SetUpButton(xyButton, "xyButton", 3, 39, 75, 4, "+ XY");
        SetUpButton(polarButton, "polarButton", 84, 39, 75, 5);
        SetUpButton(lookupButton, "lookupButton", 165, 39, 87, 6);
        SetUpButton(baseParameterButton, "baseParameterButton", 258, 39, 75, 7);
        SetUpButton(alignmentButton, "alignmentButton", 3, 75, 90, 8);
        SetUpButton(pointButton, "pointButton", 99, 75, 75, 9);

        items.Dock = DockStyle.Fill;
        items.IntegralHeight = false;
        items.ItemHeight = 15;
        items.Location = new Point(3, 117);
        items.Name = "items";
        items.Size = new Size(352, 141);
        items.TabIndex = 1;

        operations.AutoScroll = true;
        operations.Controls.Add(editButton);
        operations.Controls.Add(repositionButton);
        operations.Controls.Add(addActionButton);
        operations.Controls.Add(retargetButton);
        operations.Controls.Add(removeItemButton);
        operations.Controls.Add(lookupTableButton);
        operations.Dock = DockStyle.Fill;
        operations.Location = new Point(3, 264);
        operations.Name = "operations";
        operations.Size = new Size(352, 108);
        operations.TabIndex = 2;

        SetUpButton(editButton, "editButton", 3, 3, 80, 0);
        SetUpButton(repositionButton, "repositionButton", 89, 3, 110, 1);
        SetUpButton(addActionButton, "addActionButton", 205, 3, 80, 2);
        SetUpButton(retargetButton, "retargetButton", 3, 39, 114, 3);
        SetUpButton(removeItemButton, "removeItemButton", 123, 39, 80, 4);
        SetUpButton(lookupTableButton, "lookupTableButton", 209, 39, 88, 5);

        visibilityTools.AutoScroll = true;
        visibilityTools.Controls.Add(visibilityLabel);
        visibilityTools.Controls.Add(states);
        visibilityTools.Controls.Add(stateButtons);
        visibilityTools.Dock = DockStyle.Fill;
        visibilityTools.FlowDirection = FlowDirection.TopDown;
        visibilityTools.Location = new Point(3, 378);
        visibilityTools.Name = "visibilityTools";
        visibilityTools.Size = new Size(352, 179);
        visibilityTools.TabIndex = 3;
        visibilityTools.WrapContents = false;

        visibilityLabel.AutoSize = true;
        visibilityLabel.Location = new Point(3, 0);
        visibilityLabel.Name = "visibilityLabel";
        visibilityLabel.Size = new Size(217, 15);
        visibilityLabel.TabIndex = 0;
        visibilityLabel.Text = resources.GetString("visibilityLabel.Text");

        states.DropDownStyle = ComboBoxStyle.DropDownList;
        states.Location = new Point(3, 18);
        states.Name = "states";
        states.Size = new Size(210, 23);
        states.TabIndex = 1;

        stateButtons.Controls.Add(addStateButton);
        stateButtons.Controls.Add(registerStateButton);
        stateButtons.Controls.Add(renameStateButton);
        stateButtons.Controls.Add(removeStateButton);
        stateButtons.Controls.Add(defaultStateButton);
        stateButtons.Controls.Add(stateParametersButton);
        stateButtons.Location = new Point(3, 47);
        stateButtons.Name = "stateButtons";
        stateButtons.Size = new Size(310, 120);
        stateButtons.TabIndex = 2;

        SetUpButton(addStateButton, "addStateButton", 3, 3, 80, 0);
        SetUpButton(registerStateButton, "registerStateButton", 89, 3, 113, 1);
        SetUpButton(renameStateButton, "renameStateButton", 208, 3, 92, 2);
        SetUpButton(removeStateButton, "removeStateButton", 3, 39, 80, 3);
        SetUpButton(defaultStateButton, "defaultStateButton", 89, 39, 99, 4);
        SetUpButton(stateParametersButton, "stateParametersButton", 0, 0, 140, 5);

        status.AutoEllipsis = true;
        status.Dock = DockStyle.Fill;
        status.Location = new Point(3, 778);
        status.Name = "status";
        status.Size = new Size(1234, 42);
        status.TabIndex = 4;
        status.Text = resources.GetString("status.Text");
        status.TextAlign = ContentAlignment.MiddleLeft;

        AutoScaleDimensions = new SizeF(96F, 96F);
        AutoScaleMode = AutoScaleMode.Dpi;
        ClientSize = new Size(1240, 820);
        Controls.Add(layout);
        Icon = (Icon)resources.GetObject("$this.Icon");
        KeyPreview = true;
        MinimumSize = new Size(980, 680);
        Name = "DynamicBlockEditorForm";
        StartPosition = FormStartPosition.Manual;
        Text = resources.GetString("$this.Text");
        layout.ResumeLayout(false);
        layout.PerformLayout();
        commands.ResumeLayout(false);
        commands.PerformLayout();
        drawing.ResumeLayout(false);
        drawing.PerformLayout();
        snapping.ResumeLayout(false);
        snapping.PerformLayout();
        split.Panel1.ResumeLayout(false);
        split.Panel2.ResumeLayout(false);
        ((ISupportInitialize)split).EndInit();
        split.ResumeLayout(false);
        tabs.ResumeLayout(false);
        geometryTab.ResumeLayout(false);
        definitionTab.ResumeLayout(false);
        setup.ResumeLayout(false);
        parameters.ResumeLayout(false);
        parameters.PerformLayout();
        operations.ResumeLayout(false);
        operations.PerformLayout();
        visibilityTools.ResumeLayout(false);
        visibilityTools.PerformLayout();
        stateButtons.ResumeLayout(false);
        stateButtons.PerformLayout();
        ResumeLayout(false);

        void SetUpButton(Button button, string buttonName, int x, int y, int width, int tabIndex, string? text = null)
        {
            button.AutoSize = true;
            button.Location = new Point(x, y);
            button.Name = buttonName;
            button.Padding = new Padding(3, 0, 3, 0);
            button.Size = new Size(width, 30);
            button.TabIndex = tabIndex;
            button.Text = text ?? resources.GetString(buttonName + ".Text");
        }

        void SetUpImageButton(Button button, string buttonName, int x, int width, int tabIndex)
        {
            button.AutoSize = true;
            button.Image = (Image)resources.GetObject(buttonName + ".Image");
            button.Location = new Point(x, 3);
            button.Name = buttonName;
            button.Padding = new Padding(3, 0, 3, 0);
            button.Size = new Size(width, 30);
            button.TabIndex = tabIndex;
            toolTip1.SetToolTip(button, resources.GetString(buttonName + ".ToolTip"));
        }

        void SetUpSnapCheck(CheckBox check, string checkName, int x, int tabIndex)
        {
            check.Appearance = Appearance.Button;
            check.AutoSize = true;
            check.Image = (Image)resources.GetObject(checkName + ".Image");
            check.Location = new Point(x, 0);
            check.Margin = new Padding(0);
            check.MinimumSize = new Size(32, 32);
            check.Name = checkName;
            check.Size = new Size(32, 32);
            check.TabIndex = tabIndex;
            check.TextAlign = ContentAlignment.MiddleCenter;
            snapToolTip.SetToolTip(check, resources.GetString(checkName + ".ToolTip"));
        }
    }
}
